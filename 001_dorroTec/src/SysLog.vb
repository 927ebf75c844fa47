Imports System.Runtime.Serialization
''' <summary>
''' Not derived from RtlResult, so it carries no Type, Message or Erro.
''' </summary>
<DataContract()>
Public Class SysLog
    Public Property Id As Long
    Public Property DataCriacao As DateTime
    Public Property Tipo As Integer
    Public Property Message As String
    Public Property Identificador As Long
    Public Property Origem As String
    Public Property Utilizador As String
End Class
