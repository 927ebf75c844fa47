Imports System.Runtime.Serialization
''' <summary>
''' Only members marked EnumMember serialize. success, declared first, is the default value 0.
''' The members without EnumMember are other names the code uses for the same three values.
''' </summary>
<DataContract()>
Public Enum EnumResultType
    <EnumMember()>
    success
    <EnumMember()>
    [error]
    <EnumMember()>
    warning
    Ok = success
    Noerror = success
    ResultOK = success
    Info = success
    Erro = [error]
    Error_customer = [error]
    ResultError = [error]
    ResultWarning = warning
End Enum
