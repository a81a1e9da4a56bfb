' Puts four connectors behind the IParkingApi interface: articles, clients, documents and
' third-party tables. Each interface method forwards its call to exactly one connector and turns
' any exception into a result object of the declared type. The constructor creates all four
' connectors up front, and Dispose releases them once and clears the fields. After that, each
' forwarding call fails inside its own Try and comes back as an error result, or as a fault for
' the price lookup. A few client methods check required arguments before reaching the connector.
' List methods report failure as a list holding one error element.
Imports cydeLia
Imports lorreTia

''' <summary>
''' Facade over four business-software connectors. No method lets an exception escape: each one
''' catches it and returns an object whose Type is error and whose Message is "&lt;Method&gt;
''' Erro:: " plus the exception text. Only one level of InnerException is added, on a new line.
''' Callers must check Type on the returned object. ArtigoPvpParaClienteGet returns a bare
''' number, so it answers with a SOAP fault that carries that text instead.
''' </summary>
Public Class ParkingApi
    Implements IParkingApi
    Implements IDisposable

    ''' <summary>
    ''' Set at the end of the first Dispose call and never cleared, so a repeat call skips the
    ''' connector cleanup.
    ''' </summary>
    Private disposed As Boolean = False

    ''' <summary>
    ''' One connector per area: conArt serves both the article and the family methods, conCli the
    ''' client methods, conDoc every document method, and conTer the shipping, payment and address
    ''' tables.
    ''' </summary>
    Private conArt As SbsArtigos = Nothing
    Private conCli As SbsClientes = Nothing
    Private conDoc As SbsDocumentos = Nothing
    Private conTer As SbsTabelasTerceiros = Nothing

    ''' <summary>
    ''' All four connectors are built eagerly, outside any Try, so an exception from a connector
    ''' constructor escapes here, unlike in the forwarding methods, and no instance is produced.
    ''' </summary>
    Public Sub New()
        conArt = New SbsArtigos()
        conCli = New SbsClientes()
        conDoc = New SbsDocumentos()
        conTer = New SbsTabelasTerceiros()
    End Sub

    ''' <summary>
    ''' The disposing flag does not change what is released: the connectors are cleaned up on both
    ''' paths because that work sits outside the empty If disposing block.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A second Dispose call finds the flag already set and does nothing, so each connector's
        ' Dispose runs at most once through this method.
        If Not Me.disposed Then
            If disposing Then
            End If

            ' Nullify large fields.
            conCli.Dispose()
            ' Once a field is Nothing, any later forwarding method gets a NullReferenceException
            ' inside its Try, so it returns an error object instead of crashing the caller.
            conCli = Nothing

            conArt.Dispose()
            conArt = Nothing

            conDoc.Dispose()
            conDoc = Nothing

            conTer.Dispose()
            conTer = Nothing

        End If
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Dispose(True) has already released everything, so the runtime is told not to queue this
        ' object for finalization.
        GC.SuppressFinalize(Me)
    End Sub


#Region "IClientes"
    ''' <summary>
    ''' The connector builds the new client. On an exception, the caller gets a fresh SbsCliente in
    ''' which only Type and Message are set here.
    ''' </summary>
    Function ClienteCreate() As SbsCliente Implements IParkingApi.ClienteCreate
        Dim cli As SbsCliente = Nothing
        Try
            cli = conCli.ClienteCreate()
        Catch ex As Exception
            cli = New SbsCliente()
            cli.Type = EnumResultType.error
            cli.Message = "ClienteCreate Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then cli.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return cli
    End Function

    Function ClienteGet(Codigo As String) As SbsCliente Implements IParkingApi.ClienteGet
        Dim cli As SbsCliente = Nothing
        Try
            ' Codigo is passed on without an empty check. If the connector returns Nothing, that
            ' Nothing reaches the caller, because only exceptions are turned into error objects.
            cli = conCli.ClienteGet(Codigo)
        Catch ex As Exception
            cli = New SbsCliente()
            cli.Type = EnumResultType.error
            cli.Message = "ClienteGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then cli.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return cli
    End Function

    ''' <summary>
    ''' The result starts as success so that the null check can flag an error without calling the
    ''' connector. When the connector is called, its own result replaces this one entirely.
    ''' </summary>
    Function ClienteInsert(Cliente As SbsCliente) As SbsResult Implements IParkingApi.ClienteInsert
        Dim res As SbsResult = New SbsResult()
        res.Type = EnumResultType.success
        res.Message = ""
        Try
            If IsNothing(Cliente) Then
                res.Type = EnumResultType.error
                res.Message = "ClienteInsert Erro:: Parametro cliente inválido. Está nulo."
            Else
                ' Assigning the connector's result replaces the success object built above, so its
                ' Type and Message are whatever the connector chose.
                res = conCli.ClienteInsert(Cliente)
            End If
        Catch ex As Exception
            ' When the connector throws, the assignment above never completes, so res is still the
            ' object created at the top, and its success values are overwritten here.
            res.Type = EnumResultType.error
            res.Message = "ClienteInsert Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return res
    End Function

    Function ClienteInsertEx(Nome As String, Morada As String, Localidade As String, CPostal As String, Telef As String, Nif As String, email As String) As SbsCliente Implements IParkingApi.ClienteInsertEx
        Dim cli As SbsCliente = Nothing
        Try
            ' The object is created before the check so that the empty-NIF branch has something to
            ' mark. On the other branch it is discarded for the connector's result.
            cli = New SbsCliente()
            ' VB string equality treats Nothing as equal to "", so a null Nif is rejected here
            ' exactly like an empty one. The other six fields are not checked.
            If Nif = "" Then
                cli.Type = EnumResultType.error
                cli.Message = "ClienteInsertEx Erro:: Nº de Contribuinte é obrigatório."
            Else
                cli = conCli.ClienteInsertEx(Nome, Morada, Localidade, CPostal, Telef, Nif, email)
            End If
        Catch ex As Exception
            cli = New SbsCliente()
            cli.Type = EnumResultType.error
            cli.Message = "ClienteInsertEx Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then cli.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return cli
    End Function

    ''' <summary>
    ''' UserId and Password go to the connector unchanged. Whether they match a client is decided
    ''' there, and this method only wraps exceptions.
    ''' </summary>
    Function ClientePorAutenticacaoGet(UserId As String, Password As String) As SbsCliente Implements IParkingApi.ClientePorAutenticacaoGet
        Dim cli As SbsCliente = Nothing
        Try
            cli = conCli.ClientePorAutenticacaoGet(UserId, Password)
        Catch ex As Exception
            cli = New SbsCliente()
            cli.Type = EnumResultType.error
            cli.Message = "ClientePorAutenticacaoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then cli.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return cli
    End Function

    Function ClienteAutenticacaoUpdate(Codigo As String, UserId As String, Password As String) As SbsResult Implements IParkingApi.ClienteAutenticacaoUpdate
        Dim result As SbsResult = New SbsResult()
        result.Type = EnumResultType.success
        result.Message = ""
        Try
            ' The three checks are not exclusive, and each one overwrites Message, so the last
            ' failing one wins. For example, Codigo "" and Password "" with a valid UserId yields
            ' only the password message, and Type is error either way.
            If Codigo = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteAutenticacaoUpdate Erro:: Código de cliente é obrigatório."
            End If
            If UserId = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteAutenticacaoUpdate Erro:: User Id é obrigatório."
            End If
            If Password = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteAutenticacaoUpdate Erro:: Password é obrigatória."
            End If
            ' The connector is called only if all three checks passed. Any failed check leaves the
            ' local error result as the return value.
            If result.Type = EnumResultType.success Then
                result = conCli.ClienteAutenticacaoUpdate(Codigo, UserId, Password)
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "ClienteAutenticacaoUpdate Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then result.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Unlike ClienteInsertEx, this lookup does not require a non-empty Nif; an empty or null value
    ''' is passed straight to the connector.
    ''' </summary>
    Function ClientePorNifGet(Nif As String) As SbsCliente Implements IParkingApi.ClientePorNifGet
        Dim cli As SbsCliente = Nothing
        Try
            cli = conCli.ClientePorNifGet(Nif)
        Catch ex As Exception
            cli = New SbsCliente()
            cli.Type = EnumResultType.error
            cli.Message = "ClientePorNifGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then cli.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return cli
    End Function

    Function ClienteUpdate(Cliente As SbsCliente) As SbsResult Implements IParkingApi.ClienteUpdate
        Dim result As SbsResult = New SbsResult()
        result.Type = EnumResultType.success
        result.Message = ""
        Try
            If IsNothing(Cliente) Then
                result.Type = EnumResultType.error
                result.Message = "ClienteUpdate Erro:: Parametro cliente inválido. Está nulo."
            Else
                ' As in ClienteInsert, the connector's result replaces the local success object
                ' entirely.
                result = conCli.ClienteUpdate(Cliente)
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "ClienteUpdate Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then result.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return result
    End Function

    Function ClienteUpdateEx(Codigo As String, Nome As String, Morada As String, Localidade As String, CPostal As String, Telef As String, Nif As String, email As String) As SbsResult Implements IParkingApi.ClienteUpdateEx
        Dim result As SbsResult = New SbsResult()
        result.Type = EnumResultType.success
        result.Message = ""
        Try
            ' Only Codigo and Nif are required, and the later check overwrites the message. With
            ' both empty, the caller sees only the NIF message.
            If Codigo = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteUpdateEx Erro:: Código de cliente é obrigatório."
            End If
            If Nif = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteUpdateEx Erro:: Nº de Contribuinte é obrigatório."
            End If
            If result.Type = EnumResultType.success Then

                result = conCli.ClienteUpdateEx(Codigo, Nome, Morada, Localidade, CPostal, Telef, Nif, email)
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "ClienteUpdateEx Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then result.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' UserId is forwarded without an empty check. The answer comes only from the SbsResult the
    ''' connector returns.
    ''' </summary>
    Function ClienteUserIdExiste(UserId As String) As SbsResult Implements IParkingApi.ClienteUserIdExiste
        Dim res As SbsResult = Nothing
        Try
            res = conCli.ClienteUserIdExiste(UserId)
        Catch ex As Exception
            res = New SbsResult()
            res.Type = EnumResultType.error
            res.Message = "ClienteUserIdExiste Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return res
    End Function
#End Region

#Region "IArtigos"
    Function ArtigoGet(Codigo As String) As SbsArtigo Implements IParkingApi.ArtigoGet
        Dim art As SbsArtigo = Nothing
        Try
            art = conArt.ArtigoGet(Codigo)
        Catch ex As Exception
            art = New SbsArtigo()
            art.Type = EnumResultType.error
            art.Message = "ArtigoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then art.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return art
    End Function

    ''' <summary>
    ''' DesdeExclusive and MaxElementos go to the connector unchanged, and no paging is added here.
    ''' On failure the list has exactly one element, so callers must check that element's Type
    ''' rather than treat Count &gt; 0 as data.
    ''' </summary>
    Function ArtigosGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of SbsArtigo) Implements IParkingApi.ArtigosGet
        Dim arts As List(Of SbsArtigo) = Nothing
        Try
            arts = conArt.ArtigosGet(DesdeExclusive, MaxElementos)
        Catch ex As Exception
            arts = New List(Of SbsArtigo)
            Dim art As SbsArtigo = New SbsArtigo()
            art.Type = EnumResultType.error
            art.Message = "ArtigoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then art.Message &= vbCrLf & ex.InnerException.Message
            arts.Add(art)
        End Try
        Return arts
    End Function

    ''' <summary>
    ''' Desde is an opaque byte array passed through as is. This layer neither reads nor validates
    ''' it, and MaxElementos comes first here, unlike in ArtigosGet.
    ''' </summary>
    Function ArtigosAlteradosGet(MaxElementos As Integer, Desde() As Byte) As List(Of SbsArtigo) Implements IParkingApi.ArtigosAlteradosGet
        Dim arts As List(Of SbsArtigo) = Nothing
        Try
            arts = conArt.ArtigosAlteradosGet(MaxElementos, Desde)
        Catch ex As Exception
            arts = New List(Of SbsArtigo)
            Dim art As SbsArtigo = New SbsArtigo()
            art.Type = EnumResultType.error
            art.Message = "ArtigosAlteradosGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then art.Message &= vbCrLf & ex.InnerException.Message
            arts.Add(art)
        End Try
        Return arts
    End Function

    Function ArtigosContemNoCodigoGet(DesdeExclusive As String, MaxElementos As Integer, Contem As String) As List(Of SbsArtigo) Implements IParkingApi.ArtigosContemNoCodigoGet
        Dim arts As List(Of SbsArtigo) = Nothing
        Try
            ' Contem is forwarded with the same paging pair as ArtigosGet. Any filtering on the
            ' article code happens in the connector.
            arts = conArt.ArtigosContemNoCodigoGet(DesdeExclusive, MaxElementos, Contem)
        Catch ex As Exception
            arts = New List(Of SbsArtigo)
            Dim art As SbsArtigo = New SbsArtigo()
            art.Type = EnumResultType.error
            art.Message = "ArtigosContemNoCodigoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then art.Message &= vbCrLf & ex.InnerException.Message
            arts.Add(art)
        End Try
        Return arts
    End Function

    ''' <summary>
    ''' When the connector throws, the caller gets a SOAP fault with the error text, so a failed
    ''' lookup is not taken for a price.
    ''' </summary>
    Function ArtigoPvpParaClienteGet(Artigo As String, Cliente As String) As Double Implements IParkingApi.ArtigoPvpParaClienteGet
        ' The initial 0 is returned only if the connector returns 0. On failure the Catch always
        ' throws, so 0 never stands in for a failed lookup.
        Dim pvp As Double = 0
        Try
            pvp = conArt.ArtigoPvpParaClienteGet(Artigo, Cliente)
        Catch ex As Exception
            Dim message As String = "ArtigoPvpParaClienteGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then message &= vbCrLf & ex.InnerException.Message
            ' FaultException from System.ServiceModel reaches a WCF client as a fault carrying
            ' this message, so the caller sees an exception rather than a Double.
            Throw New ServiceModel.FaultException(message)
        End Try
        Return pvp
    End Function
#End Region

#Region "IFamilia"
    Function FamiliaGet(Codigo As String) As SbsFamilia Implements IParkingApi.FamiliaGet
        Dim fam As SbsFamilia = Nothing
        Try
            ' Families are served by the article connector; no separate connector exists for them
            ' in this class.
            fam = conArt.FamiliaGet(Codigo)
        Catch ex As Exception
            fam = New SbsFamilia()
            fam.Type = EnumResultType.error
            fam.Message = "FamiliaGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then fam.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return fam
    End Function

    Function FamiliasGet(DesdeExclusive As String, MaxElementos As Integer) As List(Of SbsFamilia) Implements IParkingApi.FamiliasGet
        Dim fam As List(Of SbsFamilia) = Nothing
        Try
            fam = conArt.FamiliasGet(DesdeExclusive, MaxElementos)
        Catch ex As Exception
            ' Same failure shape as the article lists: a new list holding a single SbsFamilia
            ' marked error.
            fam = New List(Of SbsFamilia)
            Dim _fam As SbsFamilia = New SbsFamilia()
            _fam.Type = EnumResultType.error
            _fam.Message = "FamiliasGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then _fam.Message &= vbCrLf & ex.InnerException.Message
            fam.Add(_fam)
        End Try
        Return fam
    End Function

    Function FamiliasAlteradasGet(MaxElementos As Integer, Desde() As Byte) As List(Of SbsFamilia) Implements IParkingApi.FamiliasAlteradasGet
        Dim fam As List(Of SbsFamilia) = Nothing
        Try
            ' Desde is passed through untouched, as in ArtigosAlteradosGet, with the element limit
            ' first.
            fam = conArt.FamiliasAlteradasGet(MaxElementos, Desde)
        Catch ex As Exception
            fam = New List(Of SbsFamilia)
            Dim _fam As SbsFamilia = New SbsFamilia()
            _fam.Type = EnumResultType.error
            _fam.Message = "FamiliasAlteradasGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then _fam.Message &= vbCrLf & ex.InnerException.Message
            fam.Add(_fam)
        End Try
        Return fam
    End Function

#End Region

#Region "IDocumentos"
    Function DocumentoGet(Codigo As String, Numero As Integer, Serie As String, Ano As Integer) As SbsDocumentoComercial Implements IParkingApi.DocumentoGet
        Dim doc As SbsDocumentoComercial = Nothing
        Try
            ' The four keys are forwarded unchanged. Here Serie is a String and Numero an Integer,
            ' unlike in DocumentoPdfGet.
            doc = conDoc.DocumentoGet(Codigo, Numero, Serie, Ano)
        Catch ex As Exception
            doc = New SbsDocumentoComercial()
            doc.Type = EnumResultType.error
            doc.Message = "DocumentoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then doc.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return doc
    End Function

    Function DocumentoInsert(ByRef Doc As SbsDocumentoComercial) As SbsResult Implements IParkingApi.DocumentoInsert
        Dim res As SbsResult = Nothing
        Try
            ' Doc is ByRef and handed straight to the connector. This layer does not check it for
            ' Nothing, so any such check happens downstream.
            res = conDoc.DocumentoInsert(Doc)
        Catch ex As Exception
            res = New SbsResult()
            res.Type = EnumResultType.error
            res.Message = "DocumentoInsert Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return res
    End Function

    Function DocumentoInsertEx(Header As String, Linhas As String) As SbsResult Implements IParkingApi.DocumentoInsertEx
        Dim res As SbsResult = Nothing
        Try
            ' Header and Linhas are plain strings passed on as received. Any parsing of their
            ' contents belongs to the connector.
            res = conDoc.DocumentoInsertEx(Header, Linhas)
        Catch ex As Exception
            res = New SbsResult()
            res.Type = EnumResultType.error
            res.Message = "DocumentoInsertEx Erro:: " & ex.Message

            If Not IsNothing(ex.InnerException) Then res.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return res
    End Function

    ''' <summary>
    ''' The connector's result is returned as is. Only exceptions become error here.
    ''' </summary>
    Function DocumentosUltimaData(TipoDoc As String, Serie As String) As SbsResult Implements IParkingApi.DocumentosUltimaData
        Dim res As SbsResult = Nothing
        Try
            ' TipoDoc and Serie are passed without checks. The answer is carried inside the
            ' SbsResult the connector returns.
            res = conDoc.DocumentosUltimaData(TipoDoc, Serie)
        Catch ex As Exception
            res = New SbsResult()
            res.Type = EnumResultType.error
            res.Message = "DocumentosUltimaData Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return res
    End Function
#End Region

#Region "IDocumentosA"
    ''' <summary>
    ''' Allocation happens in the connector; a thrown exception yields an empty document marked
    ''' error.
    ''' </summary>
    Function DocumentoAlocar() As SbsDocumentoComercial Implements IParkingApi.DocumentoAlocar
        Dim doc As SbsDocumentoComercial = Nothing
        Try
            doc = conDoc.DocumentoAlocar()
        Catch ex As Exception
            doc = New SbsDocumentoComercial()
            doc.Type = EnumResultType.error
            doc.Message = "DocumentoAlocar Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then doc.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return doc
    End Function

    Function DocumentoAlocarLinha() As SbsDocumentoComercialLin Implements IParkingApi.DocumentoAlocarLinha
        Dim ln As SbsDocumentoComercialLin = Nothing
        Try
            ' Line allocation has no arguments. On failure the caller gets an
            ' SbsDocumentoComercialLin carrying only the error Type and Message.
            ln = conDoc.DocumentoAlocarLinha()
        Catch ex As Exception
            ln = New SbsDocumentoComercialLin()
            ln.Type = EnumResultType.error
            ln.Message = "DocumentoAlocarLinha Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then ln.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return ln
    End Function

    Function DocumentoAdicionarLinha(ByRef Doc As SbsDocumentoComercial, ln As SbsDocumentoComercialLin) As SbsResult Implements IParkingApi.DocumentoAdicionarLinha
        Dim res As SbsResult = Nothing
        Try
            ' Doc is ByRef and forwarded with ln. Neither argument is checked here, so a Nothing
            ' line or document surfaces as whatever the connector does or throws.
            res = conDoc.DocumentoAdicionarLinha(Doc, ln)
        Catch ex As Exception
            res = New SbsResult()
            res.Type = EnumResultType.error
            res.Message = "DocumentoADicionarLinha Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return res
    End Function
#End Region

#Region "IDocumentosPdf"
    Function DocumentoPdfGet(Tipo As String, Numero As Long, Serie As Integer, Ano As Short) As SbsDocumentoComercialPdf Implements IParkingApi.DocumentoPdfGet
        Dim doc As SbsDocumentoComercialPdf = Nothing
        Try
            ' Serie arrives as an Integer and is converted with ToString before the call, while
            ' Numero (Long) and Ano (Short) stay numeric. For example, Serie 3 reaches the
            ' connector as "3".
            doc = conDoc.DocumentoPdfGet(Tipo, Numero, Serie.ToString(), Ano)
        Catch ex As Exception
            doc = New SbsDocumentoComercialPdf()
            doc.Type = EnumResultType.error
            doc.Message = "DocumentoPdfGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then doc.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return doc
    End Function
#End Region

#Region "ITabelasTerceiros"
    Function ModosExpedicaoGet() As List(Of SbsModosExpedicao) Implements IParkingApi.ModosExpedicaoGet
        ' No initial value is needed: the Try and the Catch both assign modos before the Return.
        Dim modos As List(Of SbsModosExpedicao)
        Try
            modos = conTer.ModosExpedicaoGet()
        Catch ex As Exception
            modos = New List(Of SbsModosExpedicao)
            Dim modo As SbsModosExpedicao = New SbsModosExpedicao()
            modo.Type = EnumResultType.error
            modo.Message = "ModosExpedicaoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then modo.Message &= vbCrLf & ex.InnerException.Message
            modos.Add(modo)
        End Try
        Return modos
    End Function

    Function ModoExpedicaoGet(codigo As String) As SbsModosExpedicao Implements IParkingApi.ModoExpedicaoGet
        Dim modo As SbsModosExpedicao = Nothing
        Try
            ' The codigo argument is passed unchanged. A Nothing from the connector is returned as
            ' is.
            modo = conTer.ModoExpedicaoGet(codigo)
        Catch ex As Exception
            modo = New SbsModosExpedicao()
            modo.Type = EnumResultType.error
            modo.Message = "ModoExpedicaoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then modo.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return modo
    End Function

    Function MeiosPagamentoGet() As List(Of SbsMeiosPagamento) Implements IParkingApi.MeiosPagamentoGet
        Dim meios As List(Of SbsMeiosPagamento)
        Try
            ' On failure the caller gets a one-element list whose only entry is marked error, as
            ' with the other list methods.
            meios = conTer.MeiosPagamentoGet()
        Catch ex As Exception
            meios = New List(Of SbsMeiosPagamento)
            Dim meio As SbsMeiosPagamento = New SbsMeiosPagamento()
            meio.Type = EnumResultType.error
            meio.Message = "MeiosPagamentoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then meio.Message &= vbCrLf & ex.InnerException.Message
            meios.Add(meio)
        End Try
        Return meios
    End Function

    Function MeioPagamentoGet(codigo As String) As SbsMeiosPagamento Implements IParkingApi.MeioPagamentoGet
        Dim meio As SbsMeiosPagamento = Nothing
        Try
            ' Single payment-method lookup. Only exceptions are converted, so a connector result
            ' is returned exactly as it was given.
            meio = conTer.MeioPagamentoGet(codigo)
        Catch ex As Exception
            meio = New SbsMeiosPagamento()
            meio.Type = EnumResultType.error
            meio.Message = "MeioPagamentoGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then meio.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return meio
    End Function

    Function MoradasClienteGet(CodCliente As String) As List(Of SbsMoradas) Implements IParkingApi.MoradasClienteGet
        Dim moradas As List(Of SbsMoradas)
        Try
            ' CodCliente is forwarded without a check. An error is again reported as a one-element
            ' list rather than an empty one.
            moradas = conTer.MoradasClienteGet(CodCliente)
        Catch ex As Exception
            moradas = New List(Of SbsMoradas)
            Dim morada As SbsMoradas = New SbsMoradas()
            morada.Type = EnumResultType.error
            morada.Message = "MoradasClienteGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then morada.Message &= vbCrLf & ex.InnerException.Message
            moradas.Add(morada)
        End Try
        Return moradas
    End Function

    Function MoradaClienteGet(CodCliente As String, CodMorada As String) As SbsMoradas Implements IParkingApi.MoradaClienteGet
        Dim morada As SbsMoradas = Nothing
        Try
            ' Both codes go to the connector in the order received, client first and then address.
            morada = conTer.MoradaClienteGet(CodCliente, CodMorada)
        Catch ex As Exception
            morada = New SbsMoradas()
            morada.Type = EnumResultType.error
            morada.Message = "MoradaClienteGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then morada.Message &= vbCrLf & ex.InnerException.Message
        End Try
        Return morada
    End Function
#End Region

End Class
