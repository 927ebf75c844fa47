Imports System.Runtime.Serialization
''' <summary>
''' A standalone record; unlike the result classes, it has no Type, Message or Erro.
''' </summary>
<DataContract()>
Public Class SysOperation
    Public Property Id As Long
    Public Property ComandoId As Integer
    Public Property ComandoTxt As String
    Public Property ComandoRes As String
    Public Property ComandoStatus As Integer
    Public Property DataCriacao As DateTime
    Public Property DataOpercao As DateTime
    Public Property CallerId As String

End Class
