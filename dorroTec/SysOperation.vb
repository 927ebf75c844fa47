' Contract for one recorded command: its Id, command number, text, result text, status code, two
' timestamps and CallerId. Every member is an auto-property with no logic.
Imports System.Runtime.Serialization
<DataContract()>
Public Class SysOperation
    <DataMember()>
    Public Property Id As Long
    <DataMember()>
    Public Property ComandoId As Integer
    <DataMember()>
    Public Property ComandoTxt As String
    <DataMember()>
    Public Property ComandoRes As String
    <DataMember()>
    Public Property ComandoStatus As Integer
    <DataMember()>
    Public Property DataCriacao As DateTime
    <DataMember()>
    Public Property DataOpercao As DateTime
    <DataMember()>
    Public Property CallerId As String

End Class
