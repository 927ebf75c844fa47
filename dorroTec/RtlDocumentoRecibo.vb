' Defines the data contracts for a receipt, with the same shape as the commercial document.
' RtlDocumentoRecibo wraps one RtlDocumentoReciboCab header and a list of RtlDocumentoReciboLin
' lines, and all three inherit RtlResult. Each line names another document by type, series and
' number and gives a Valor. No member sums the line values or checks them against anything.
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations
<DataContract()>
Public Class RtlDocumentoRecibo
    Inherits RtlResult

    Private m_Document_Header As RtlDocumentoReciboCab
    Private m_Document_Rows As List(Of RtlDocumentoReciboLin)
    ''' <summary>
    ''' Creates an empty header and an empty line list, so both are non-Nothing after New.
    ''' Deserialization by DataContractSerializer skips this constructor, so a missing member stays
    ''' Nothing.
    ''' </summary>
    Sub New()
        m_Document_Header = New RtlDocumentoReciboCab
        m_Document_Rows = New List(Of RtlDocumentoReciboLin)
    End Sub
    <DataMember()>
    Public Property DocHeader As RtlDocumentoReciboCab
        Get
            Return m_Document_Header
        End Get
        Set(value As RtlDocumentoReciboCab)
            m_Document_Header = value
        End Set
    End Property
    <DataMember()>
    Public Property DocLines As List(Of RtlDocumentoReciboLin)
        Get
            Return m_Document_Rows
        End Get
        Set(value As List(Of RtlDocumentoReciboLin))
            ' Replaces the list reference; a list obtained from DocLines earlier is no longer
            ' attached to this receipt.
            m_Document_Rows = value
        End Set
    End Property


End Class


<DataContract()>
Public Class RtlDocumentoReciboCab
    Inherits RtlResult

    Private m_Tipo As String
    Private m_Serie As String
    Private m_Numero As Integer
    ''' <summary>
    ''' Data is a String here, unlike the DateTime Data of RtlDocumentoComercialCab, so it is stored
    ''' without parsing or validation.
    ''' </summary>
    Private m_Data As String
    Private m_Terceiro As String
    ''' <summary>
    ''' MeioPagamento is a plain Integer with default 0; no enum or range restricts it.
    ''' </summary>
    Private m_MeioPagamento As Integer
    Private m_Observacoes As String

    <DataMember()>
    Public Property TipoDocumento As String
        Get
            Return m_Tipo
        End Get
        Set(value As String)
            m_Tipo = value
        End Set
    End Property
    <DataMember()>
    Public Property Serie As String
        Get
            Return m_Serie
        End Get
        Set(value As String)
            m_Serie = value
        End Set
    End Property

    <DataMember()>
    Public Property Numero As Integer
        Get
            Return m_Numero
        End Get
        Set(value As Integer)
            m_Numero = value
        End Set
    End Property
    <DataMember()>
    Public Property Data As String
        Get
            Return m_Data
        End Get
        Set(value As String)
            m_Data = value
        End Set
    End Property
    <DataMember()>
    Public Property Terceiro As String
        Get
            Return m_Terceiro
        End Get
        Set(value As String)
            m_Terceiro = value
        End Set
    End Property
    <DataMember()>
    Public Property MeioPagamento As Integer
        Get
            Return m_MeioPagamento
        End Get
        Set(value As Integer)
            m_MeioPagamento = value
        End Set
    End Property
    <DataMember()>
    Public Property Observacoes As String
        Get
            Return m_Observacoes
        End Get
        Set(value As String)
            m_Observacoes = value
        End Set
    End Property

End Class

<DataContract()>
Public Class RtlDocumentoReciboLin
    Inherits RtlResult

    Private m_TipoDocumento As String
    Private m_Serie As String
    Private m_Numero As Integer
    Private m_Valor As Double
    ''' <summary>
    ''' Defaults to 0, which is Nova (and equally Ok), for any line whose Status is never set.
    ''' </summary>
    Private m_LineStatus As enumLineReciboStatus

    ''' <summary>
    ''' The DocLiq properties are backed by fields named m_TipoDocumento, m_Serie and m_Numero,
    ''' matching the TipoDocumento, Serie and Numero that the document headers carry.
    ''' </summary>
    <DataMember()>
    Public Property DocLiqTipo As String
        Get
            Return m_TipoDocumento
        End Get
        Set(value As String)
            m_TipoDocumento = value
        End Set
    End Property
    <DataMember()>
    Public Property DocLiqSerie As String
        Get
            Return m_Serie
        End Get
        Set(value As String)
            m_Serie = value
        End Set
    End Property
    <DataMember()>
    Public Property DocLiqNumero As Integer
        Get
            Return m_Numero
        End Get
        Set(value As Integer)
            m_Numero = value
        End Set
    End Property
    <DataMember()>
    Public Property Valor As Double
        Get
            Return m_Valor
        End Get
        Set(value As Double)
            m_Valor = value
        End Set
    End Property


    <DataMember()>
    Public Property Status As enumLineReciboStatus
        Get
            Return m_LineStatus
        End Get
        Set(value As enumLineReciboStatus)
            m_LineStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Ok equals Nova (0) and Deleted equals Removida (1). Outro (2) has no alias, so Status = Ok
    ''' cannot be told apart from Status = Nova.
    ''' </summary>
    Public Enum enumLineReciboStatus
        Nova
        Removida
        Outro
        Ok = Nova
        Deleted = Removida
    End Enum

End Class
