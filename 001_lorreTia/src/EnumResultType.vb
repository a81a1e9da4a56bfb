Imports System.Runtime.Serialization


''' <summary>
''' Wire values are the member names, so renaming one breaks existing clients.
''' The other names are aliases of the three values, declared without EnumMember, so the wire
''' still carries only success, error and warning.
''' </summary>
<DataContract()> Public Enum EnumResultType
    <EnumMember()> success = 0
    <EnumMember()> [error] = 1
    <EnumMember()> warning = 2
    Sucesso = success
    RetCode_OK = success
    Ok = success
    isSucess = success
    ResultOK = success
    Erro = [error]
    ErroInterno = [error]
    RetCode_Fail = [error]
    ErrorSimple = [error]
    _error = [error]
    isError = [error]
    rtErro = [error]
    Aviso = warning
End Enum
