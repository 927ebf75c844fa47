Imports System.Runtime.Serialization
''' <summary>
''' Only members marked EnumMember serialize. success, declared first, is the default value 0.
''' </summary>
<DataContract()>
Public Enum EnumResultType
    <EnumMember()>
    success
    <EnumMember()>
    [error]
    <EnumMember()>
    warning
End Enum
