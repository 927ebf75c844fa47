' Defines the data contracts for a commercial document. RtlDocumentoComercial wraps one
' RtlDocumentoComercialCab header and a list of RtlDocumentoComercialLin lines, and
' RtlDocumentoComercialPdf pairs a Name with an Imagem string. Every class here inherits
' RtlResult, so the document, its header and each line carry their own Type, Message and Erro, and
' nothing here combines them. The members only store values: no code here computes totals,
' discounts or Iva, so a field such as TotalDocumento or TotalComDesconto holds whatever the
' caller set. The Range and StringLength limits on line properties apply only when a
' DataAnnotations validator runs over the object.
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations
<DataContract()>
Public Class RtlDocumentoComercial
    Inherits RtlResult

    Private m_Document_Header As RtlDocumentoComercialCab
    Private m_Document_Rows As List(Of RtlDocumentoComercialLin)
    ''' <summary>
    ''' Gives every document an empty header and an empty line list, so DocHeader and DocLines are
    ''' not Nothing for an instance built with New. DataContractSerializer creates instances without
    ''' running constructors, so a deserialized document whose payload omits either member holds
    ''' Nothing there.
    ''' </summary>
    Sub New()
        m_Document_Header = New RtlDocumentoComercialCab
        m_Document_Rows = New List(Of RtlDocumentoComercialLin)
    End Sub
    <DataMember()>
    Public Property DocHeader As RtlDocumentoComercialCab
        Get
            Return m_Document_Header
        End Get
        Set(value As RtlDocumentoComercialCab)
            m_Document_Header = value
        End Set
    End Property
    <DataMember()>
    Public Property DocLines As List(Of RtlDocumentoComercialLin)
        Get
            ' Returns the live list, so callers add lines with DocLines.Add and need no setter for
            ' that.
            Return m_Document_Rows
        End Get
        Set(value As List(Of RtlDocumentoComercialLin))
            m_Document_Rows = value
        End Set
    End Property

    ''' <summary>
    ''' Nested enum with compras = 0 and vendas = 1, so an unset variable of this type reads
    ''' compras.
    ''' </summary>
    Public Enum enumDocumentType
        compras
        vendas
    End Enum


End Class

''' <summary>
''' Uses public fields instead of properties. Imagem is a String, so any image content travels as
''' text, in whatever encoding the producer used.
''' </summary>
<DataContract()>
Public Class RtlDocumentoComercialPdf
    Inherits RtlResult

    <DataMember()>
    Public Name As String
    <DataMember()>
    Public Imagem As String
End Class

<DataContract()>
Public Class RtlDocumentoComercialCab
    Inherits RtlResult
    ''' <summary>
    ''' Only values reached through a DataMember property below are part of the contract. Fields
    ''' such as m_TerceiroNome, m_Moeda or m_TotalDescontosCab have no property in this class, so
    ''' they never leave or enter an instance through serialization.
    ''' </summary>
    Private m_Tipo As String
    Private m_Numero As Integer
    Private m_Data As DateTime
    Private m_Terceiro As String
    Private m_Anulado As Boolean
    Private m_TerceiroMorada As String
    Private m_TerceiroNome As String
    Private m_TerceiroCodPostal As String
    Private m_TerceiroLocalidade As String
    Private m_Moeda As String
    Private m_ModoEntrega As String
    Private m_ModoEntregaId As String
    Private m_Matricula As String
    Private m_Sector As String
    Private m_Serie As String
    Private m_Ano As Integer
    Private m_DescargaMorada As String
    Private m_DescargaLocalidade As String
    Private m_DescargaCodPostal As String
    Private m_DescargaPais As String
    Private m_DescargaData As String
    Private m_DescargaHora As String
    Private m_RegimeIva As String
    Private m_BlNotasTerceiro As String
    Private m_EncAprovada As Boolean
    Private m_IvaIncluido As Boolean
    Private m_Liquidado As Boolean
    Private m_Observacoes As String
    Private m_ObsTerceiro As String
    Private m_Processo As String
    Private m_Vendedor As String
    ''' <summary>
    ''' Totals are Double, so they follow binary floating point. For example, 0.1 + 0.2 gives
    ''' 0.30000000000000004, and nothing here rounds to currency precision.
    ''' </summary>
    Private m_TotalMercadoria As Double
    Private m_TotalOutros As Double
    Private m_TotalPortes As Double
    Private m_Convertida As Boolean
    Private m_DescontoGlobalValor As Double
    Private m_DescontoGlobalPerc1 As Double
    Private m_TotalDescontosCab As Double
    Private m_TotalDescontosLinha As Double
    Private m_DocOrigem As String
    Private m_TotalIVA As Double
    ''' <summary>
    ''' m_TotalPagar is exposed under the name TotalDocumento, not under a property of its own name.
    ''' </summary>
    Private m_TotalPagar As Double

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
    Public Property Sector As String
        Get
            Return m_Sector
        End Get
        Set(value As String)
            m_Sector = value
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
    Public Property DocumentoOrigem As String
        Get
            Return m_DocOrigem
        End Get
        Set(value As String)
            m_DocOrigem = value
        End Set
    End Property

    ''' <summary>
    ''' Ano and Numero are plain Integers that default to 0 when never set. Nothing here checks that
    ''' Ano matches the year of Data.
    ''' </summary>
    <DataMember()>
    Public Property Ano As Integer
        Get
            Return m_Ano
        End Get
        Set(value As Integer)
            m_Ano = value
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
    ''' <summary>
    ''' An unset Data, or one missing from the payload, is DateTime.MinValue rather than Nothing,
    ''' because DateTime is a value type.
    ''' </summary>
    <DataMember()>
    Public Property [Data] As DateTime
        Get
            Return m_Data
        End Get
        Set(value As DateTime)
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
    Public Property Anulado As Boolean
        Get
            Return m_Anulado
        End Get
        Set(value As Boolean)
            m_Anulado = value
        End Set
    End Property
    <DataMember()>
    Public Property Matricula As String
        Get
            Return m_Matricula
        End Get
        Set(value As String)
            m_Matricula = value
        End Set
    End Property
    <DataMember()>
    Public Property DescargaMorada As String
        Get
            Return m_DescargaMorada
        End Get
        Set(value As String)
            m_DescargaMorada = value
        End Set
    End Property
    <DataMember()>
    Public Property DescargaLocalidade As String
        Get
            Return m_DescargaLocalidade
        End Get
        Set(value As String)
            m_DescargaLocalidade = value
        End Set
    End Property
    <DataMember()>
    Public Property DescargaCodPostal As String
        Get
            Return m_DescargaCodPostal
        End Get
        Set(value As String)
            m_DescargaCodPostal = value
        End Set
    End Property
    <DataMember()>
    Public Property DescargaPais As String
        Get
            Return m_DescargaPais
        End Get
        Set(value As String)
            m_DescargaPais = value
        End Set
    End Property
    ''' <summary>
    ''' DescargaData and DescargaHora are Strings, unlike the DateTime Data above. They are stored
    ''' as given, with no parsing or format check.
    ''' </summary>
    <DataMember()>
    Public Property DescargaData As String
        Get
            Return m_DescargaData
        End Get
        Set(value As String)
            m_DescargaData = value
        End Set
    End Property
    <DataMember()>
    Public Property DescargaHora As String
        Get
            Return m_DescargaHora
        End Get
        Set(value As String)
            m_DescargaHora = value
        End Set
    End Property
    <DataMember()>
    Public Property RegimeIva As String
        Get
            Return m_RegimeIva
        End Get
        Set(value As String)
            m_RegimeIva = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a flag only. No member here adjusts TotalMercadoria or TotalIVA according to it.
    ''' </summary>
    <DataMember()>
    Public Property IvaIncluido As Boolean
        Get
            Return m_IvaIncluido
        End Get
        Set(value As Boolean)
            m_IvaIncluido = value
        End Set
    End Property
    <DataMember()>
    Public Property Liquidado As Boolean
        Get
            Return m_Liquidado
        End Get
        Set(value As Boolean)
            m_Liquidado = value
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

    <DataMember()>
    Public Property TotalMercadoria As Double
        Get
            Return m_TotalMercadoria
        End Get
        Set(value As Double)
            m_TotalMercadoria = value
        End Set
    End Property

    <DataMember()>
    Public Property TotalPortes As Double
        Get
            Return m_TotalPortes
        End Get
        Set(value As Double)
            m_TotalPortes = value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes the same m_TotalPortes as TotalPortes, so the two names are aliases.
    ''' Setting TotalPortes = 5 and then ValorPortes = 7 makes both read 7. Both are DataMembers, so
    ''' the value is serialized twice, and on deserialization whichever of the two is applied last
    ''' wins.
    ''' </summary>
    <DataMember()>
    Public Property ValorPortes As Double
        Get
            Return m_TotalPortes
        End Get
        Set(value As Double)
            m_TotalPortes = value
        End Set
    End Property


    <DataMember()>
    Public Property TotalOutros As Double
        Get
            Return m_TotalOutros
        End Get
        Set(value As Double)
            m_TotalOutros = value
        End Set
    End Property
    <DataMember()>
    Public Property TotalIVA As Double
        Get
            Return m_TotalIVA
        End Get
        Set(value As Double)
            m_TotalIVA = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by m_TotalPagar. It is not derived from TotalMercadoria, TotalPortes, TotalOutros or
    ''' TotalIVA, so it can disagree with their sum.
    ''' </summary>
    <DataMember()>
    Public Property TotalDocumento As Double
        Get
            Return m_TotalPagar
        End Get
        Set(value As Double)
            m_TotalPagar = value
        End Set
    End Property
    ''' <summary>
    ''' The value discount and the percentage discount are independent fields. Nothing here converts
    ''' one into the other or checks that they agree.
    ''' </summary>
    <DataMember()>
    Public Property DescontoGlobalEmValor As Double
        Get
            Return m_DescontoGlobalValor
        End Get
        Set(value As Double)
            m_DescontoGlobalValor = value
        End Set
    End Property
    <DataMember()>
    Public Property DescontoGlobalEmPerc1 As Double
        Get
            Return m_DescontoGlobalPerc1
        End Get
        Set(value As Double)
            m_DescontoGlobalPerc1 = value
        End Set
    End Property
    ''' <summary>
    ''' Convertida, Processo and Vendedor are stored as given, with no effect on any other member.
    ''' </summary>
    <DataMember()>
    Public Property Convertida As Boolean
        Get
            Return m_Convertida
        End Get
        Set(value As Boolean)
            m_Convertida = value
        End Set
    End Property

    <DataMember()>
    Public Property Processo As String
        Get
            Return m_Processo
        End Get
        Set(value As String)
            m_Processo = value
        End Set
    End Property
    <DataMember()>
    Public Property Vendedor As String
        Get
            Return m_Vendedor
        End Get
        Set(value As String)
            m_Vendedor = value
        End Set
    End Property

End Class

''' <summary>
''' One document line. Quantities, prices, discounts, Iva and totals are all caller-supplied, and
''' none of them is calculated from the others here.
''' </summary>
<DataContract()>
Public Class RtlDocumentoComercialLin
    Inherits RtlResult

    Private m_ArtigoID As String
    Private m_ArtigoDescricao As String
    Private m_Quantidade As Double
    Private m_PrecoUnitario As Double
    Private m_PrecoUnitarioComDesconto As Double
    Private m_TxDesconto As Double
    Private m_VlDesconto As Double
    Private m_CpDesconto As String
    Private m_TaxaIva As Double
    Private m_ValorIva As Double
    Private m_TotalComDesconto As Double
    Private m_TotalSemDesconto As Double
    Private m_Total As Double
    Private m_Linha As Integer
    Private m_Armazem As String
    ''' <summary>
    ''' Defaults to 0, which is enumLineStatus.Nova, so a line whose Status is never set reads as
    ''' Nova (also Insert).
    ''' </summary>
    Private m_LineStatus As enumLineStatus
    Private m_CorID As String
    Private m_TamanhoID As String

    ''' <summary>
    ''' StringLength(20) does not stop the setter. A longer ArtigoId is stored unchanged and is
    ''' reported only when a validator checks the object.
    ''' </summary>
    <DataMember(), StringLength(20)>
    Public Property ArtigoId As String
        Get
            Return m_ArtigoID
        End Get
        Set(value As String)
            m_ArtigoID = value
        End Set
    End Property
    <DataMember(), StringLength(1000)>
    Public Property ArtigoDescricao As String
        Get
            Return m_ArtigoDescricao
        End Get
        Set(value As String)
            m_ArtigoDescricao = value
        End Set
    End Property
    ''' <summary>
    ''' Range(0, 9999999) has inclusive bounds, and like StringLength it is enforced only by
    ''' validation. Assigning -1 stores -1 until a validator reports it.
    ''' </summary>
    <DataMember(), Range(0, 9999999)>
    Public Property Quantidade As Double
        Get
            Return m_Quantidade
        End Get
        Set(value As Double)
            m_Quantidade = value
        End Set
    End Property
    <DataMember(), Range(0, 9999999)>
    Public Property PrecoUnitario As Double
        Get
            Return m_PrecoUnitario
        End Get
        Set(value As Double)
            m_PrecoUnitario = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike PrecoUnitario, this property carries no Range attribute. It is not derived from
    ''' PrecoUnitario and TaxaDesconto; the caller must set it consistently.
    ''' </summary>
    <DataMember()>
    Public Property PrecoUnitarioComDesconto As Double
        Get
            Return m_PrecoUnitarioComDesconto
        End Get
        Set(value As Double)
            m_PrecoUnitarioComDesconto = value
        End Set
    End Property
    <DataMember()>
    Public Property TaxaDesconto As Double
        Get
            Return m_TxDesconto
        End Get
        Set(value As Double)
            m_TxDesconto = value
        End Set
    End Property
    <DataMember()>
    Public Property ValorDesconto As Double
        Get
            Return m_VlDesconto
        End Get
        Set(value As Double)
            m_VlDesconto = value
        End Set
    End Property
    ''' <summary>
    ''' Free-text string stored as given. No code here parses it or relates it to TaxaDesconto or
    ''' ValorDesconto.
    ''' </summary>
    <DataMember()>
    Public Property ComposicaoDesconto As String
        Get
            Return m_CpDesconto
        End Get
        Set(value As String)
            m_CpDesconto = value
        End Set
    End Property
    <DataMember()>
    Public Property ValorIva As Double
        Get
            Return m_ValorIva
        End Get
        Set(value As Double)
            m_ValorIva = value
        End Set
    End Property

    <DataMember(), Range(0, 9999999)>
    Public Property TotalComDesconto As Double
        Get
            Return m_TotalComDesconto
        End Get
        Set(value As Double)
            m_TotalComDesconto = value
        End Set
    End Property
    <DataMember(), Range(0, 9999999)>
    Public Property TotalSemDesconto As Double
        Get
            Return m_TotalSemDesconto
        End Get
        Set(value As Double)
            m_TotalSemDesconto = value
        End Set
    End Property

    ''' <summary>
    ''' Linha defaults to 0 and is not assigned when a line is added to DocLines, so any numbering
    ''' comes from the caller.
    ''' </summary>
    <DataMember()>
    Public Property Linha As Integer
        Get
            Return m_Linha
        End Get
        Set(value As Integer)
            m_Linha = value
        End Set
    End Property
    <DataMember()>
    Public Property Armazem As String
        Get
            Return m_Armazem
        End Get
        Set(value As String)
            m_Armazem = value
        End Set
    End Property
    <DataMember()>
    Public Property CorId As String
        Get
            Return m_CorID
        End Get
        Set(value As String)
            m_CorID = value
        End Set
    End Property
    <DataMember()>
    Public Property TamanhoId As String
        Get
            Return m_TamanhoID
        End Get
        Set(value As String)
            m_TamanhoID = value
        End Set
    End Property
    <DataMember()>
    Public Property Status As enumLineStatus
        Get
            Return m_LineStatus
        End Get
        Set(value As enumLineStatus)
            m_LineStatus = value
        End Set
    End Property

    ''' <summary>
    ''' The aliases share values: Insert = Nova = 0, Delete = Deleted = Removida = 1, Existing =
    ''' Outro = 2. Comparing Status with Delete is therefore the same test as comparing it with
    ''' Removida.
    ''' </summary>
    Public Enum enumLineStatus
        Nova
        Removida
        Outro
        Insert = Nova
        Delete = Removida
        Deleted = Removida
        Existing = Outro
    End Enum

End Class
