' Status values for a result; DataContractSerializer sends each by member name, not number.
Imports System.Runtime.Serialization


<DataContract()> Public Enum EnumResultType
    <EnumMember()> success = 0
    <EnumMember()> [error] = 1
    <EnumMember()> warning = 2
End Enum
