' Declares the WCF service contract that remote callers use to read and write clients, articles,
' families, commercial documents, shipping modes, payment methods and client addresses. Entities
' travel as the Sbs types imported from lorreTia, and most write operations report their outcome
' through SbsResult instead of returning the entity. The interface fixes only the message shapes,
' so any implementation must keep these exact signatures for existing client proxies to keep
' working.
Imports System.ServiceModel
Imports lorreTia

''' <summary>
''' WCF exposes only interfaces marked as a service contract, and only members carrying
''' OperationContract become callable; a method added here without that attribute is invisible to
''' clients.
''' </summary>
<ServiceContract()>
Public Interface IParkingApi

    <OperationContract()>
    Function ClienteGet(Codigo As String) As SbsCliente

    <OperationContract()>
    Function ClientePorNifGet(Nif As String) As SbsCliente

    <OperationContract()>
    Function ClienteCreate() As SbsCliente

    <OperationContract()>
    Function ClienteInsert(Cliente As SbsCliente) As SbsResult

    ''' <summary>
    ''' Unlike ClienteInsert, this variant takes flat strings instead of a composite SbsCliente and
    ''' returns the client object rather than an SbsResult.
    ''' </summary>
    <OperationContract()>
    Function ClienteInsertEx(Nome As String, Morada As String, Localidade As String, CPostal As String, Telef As String, Nif As String, email As String) As SbsCliente

    <OperationContract()>
    Function ClienteUpdate(Cliente As SbsCliente) As SbsResult

    <OperationContract()>
    Function ClienteUpdateEx(Codigo As String, Nome As String, Morada As String, Localidade As String, CPostal As String, Telef As String, Nif As String, email As String) As SbsResult

    <OperationContract()>
    Function ClientePorAutenticacaoGet(UserId As String, Password As String) As SbsCliente

    <OperationContract()>
    Function ClienteUserIdExiste(UserId As String) As SbsResult

    <OperationContract()>
    Function ClienteAutenticacaoUpdate(Codigo As String, UserId As String, Password As String) As SbsResult

    <OperationContract()>
    Function ArtigoGet(Codigo As String) As SbsArtigo

    <OperationContract()>
    Function ArtigosGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of SbsArtigo)

    ''' <summary>
    ''' Desde is a raw byte array, not a date or string, so WCF carries it as binary data and
    ''' callers must pass the bytes as they have them.
    ''' </summary>
    <OperationContract()>
    Function ArtigosAlteradosGet(MaxElementos As Integer, Desde() As Byte) As List(Of SbsArtigo)

    <OperationContract()>
    Function ArtigosContemNoCodigoGet(DesdeExclusive As String, MaxElementos As Integer, Contem As String) As List(Of SbsArtigo)

    <OperationContract()>
    Function ArtigoPvpParaClienteGet(Artigo As String, Cliente As String) As Double

    <OperationContract()>
    Function FamiliaGet(Codigo As String) As SbsFamilia

    <OperationContract()>
    Function FamiliasGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of SbsFamilia)

    <OperationContract()>
    Function FamiliasAlteradasGet(MaxElementos As Integer, Desde() As Byte) As List(Of SbsFamilia)

    <OperationContract()>
    Function DocumentoGet(Codigo As String, Numero As Integer, Serie As String, Ano As Integer) As SbsDocumentoComercial

    ''' <summary>
    ''' ByRef makes Doc an in/out parameter, so WCF sends the document back in the reply and changes
    ''' made by the service reach the caller along with the SbsResult.
    ''' </summary>
    <OperationContract()>
    Function DocumentoInsert(ByRef Doc As SbsDocumentoComercial) As SbsResult

    <OperationContract()>
    Function DocumentoInsertEx(Header As String, Linhas As String) As SbsResult

    <OperationContract()>
    Function DocumentosUltimaData(TipoDoc As String, Serie As String) As SbsResult

    ''' <summary>
    ''' DocumentoAlocar and DocumentoAlocarLinha take no input and return entity instances, which
    ''' can then be filled and passed to DocumentoAdicionarLinha and DocumentoInsert.
    ''' </summary>
    <OperationContract()>
    Function DocumentoAlocar() As SbsDocumentoComercial

    <OperationContract()>
    Function DocumentoAlocarLinha() As SbsDocumentoComercialLin

    <OperationContract()>
    Function DocumentoAdicionarLinha(ByRef Doc As SbsDocumentoComercial, ln As SbsDocumentoComercialLin) As SbsResult

    ''' <summary>
    ''' Numero, Serie and Ano are Long, Integer and Short here, while DocumentoGet takes Integer,
    ''' String and Integer, so callers must convert the same identifiers differently for each
    ''' operation.
    ''' </summary>
    <OperationContract()>
    Function DocumentoPdfGet(Tipo As String, Numero As Long, Serie As Integer, Ano As Short) As SbsDocumentoComercialPdf

    <OperationContract()>
    Function ModosExpedicaoGet() As List(Of SbsModosExpedicao)

    <OperationContract()>
    Function ModoExpedicaoGet(codigo As String) As SbsModosExpedicao

    <OperationContract()>
    Function MeiosPagamentoGet() As List(Of SbsMeiosPagamento)

    <OperationContract()>
    Function MeioPagamentoGet(codigo As String) As SbsMeiosPagamento

    <OperationContract()>
    Function MoradasClienteGet(CodCliente As String) As List(Of SbsMoradas)

    <OperationContract()>
    Function MoradaClienteGet(CodCliente As String, CodMorada As String) As SbsMoradas

End Interface
