' Log entry contract made only of auto-properties. It does not inherit RtlResult, and unset values
' stay 0, Nothing or DateTime.MinValue.
Imports System.Runtime.Serialization
<DataContract()>
Public Class SysLog
    <DataMember()>
    Public Property Id As Long
    <DataMember()>
    Public Property DataCriacao As DateTime
    <DataMember()>
    Public Property Tipo As Integer
    <DataMember()>
    Public Property Message As String
    <DataMember()>
    Public Property Identificador As Long
    <DataMember()>
    Public Property Origem As String
    <DataMember()>
    Public Property Utilizador As String
End Class
