' Base for the Rtl data contracts: every inheritor carries a Type, a Message and an Erro number.
' The three are independent, so setting Type to [error] leaves Erro at 0 unless it is set as well.
Imports System.Runtime.Serialization
<DataContract()>
Public Class RtlResult

    ''' <summary>
    ''' Assigning an alias such as ResultOK stores success (0), and it serializes under that name.
    ''' </summary>
    Private _resulttype As EnumResultType = EnumResultType.success
    <DataMember()>
    Public Property Type As EnumResultType
        Get
            Return _resulttype
        End Get
        Set(value As EnumResultType)
            _resulttype = value
        End Set
    End Property

    Private _resultmessage As String = ""
    <DataMember()>
    Public Property Message As String
        Get
            Return _resultmessage
        End Get
        Set(value As String)
            _resultmessage = value
        End Set
    End Property

    ''' <summary>
    ''' Int64 code with default 0, kept apart from Type.
    ''' </summary>
    Private _error As Int64 = 0
    <DataMember()>
    Public Property Erro As Int64
        Get
            Return _error
        End Get
        Set(value As Int64)
            _error = value
        End Set
    End Property

End Class
