' Carries a Token, a User and a Password as one data contract. Unlike the Rtl classes it does not
' inherit RtlResult, so it has no Type, Message or Erro.
Imports System.Runtime.Serialization
<DataContract()>
Public Class Autenticacao

    ''' <summary>
    ''' The String.Empty initializers run only for instances built with New. DataContractSerializer
    ''' skips them, so a member left out of the payload reads Nothing.
    ''' </summary>
    Private _Token As String = String.Empty
    <DataMember()>
    Public Property Token As String
        Get
            Return _Token
        End Get
        Set(value As String)
            _Token = value
        End Set
    End Property

    Private _User As String = String.Empty
    <DataMember()>
    Public Property User As String
        Get
            Return _User
        End Get
        Set(value As String)
            _User = value
        End Set
    End Property

    Private _Password As String = String.Empty
    <DataMember()>
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

End Class
