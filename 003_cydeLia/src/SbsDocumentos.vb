' Bridges an ERP document API and the program's own document structures. It reads commercial
' documents into SbsDocumentoComercial, builds and finalizes new ones from those structures or
' from delimited strings, records quantities against original document lines, and prints a
' document to a PDF returned as base64. The constructor copies database settings into shared
' SbsHlpDb fields, which the logger, the queries and DocumentoPrintPdf read later. The methods
' that call the API each create a new SbsApi and run their steps only while the result Type stays
' success. In Finally they release the API objects and call Terminar; DocumentoGet and
' DocumentoInsert also hold a semaphore between Semaforo_SetRed and Semaforo_SetGreen.
Imports lorreTia
Imports System.IO

Public Class SbsDocumentos
    Implements IDisposable

#Region "Fields"

    Private disposed As Boolean = False
    ''' <summary>
    ''' Settings are read once in the constructor. Every method takes from here the API paths and
    ''' credentials, the defaults for tipo, série, sector and armazém, the output folders and the
    ''' log level.
    ''' </summary>
    Private gl_Settings As WsSettings = Nothing
    ''' <summary>
    ''' Logger shared by all methods of the instance; it is created last in the constructor.
    ''' </summary>
    Private gl_Log As SbsLogger = Nothing

#End Region

#Region "Constructors"

    Sub New()

        ' The settings are loaded and copied into SbsHlpDb before DbSysBuildConnectionString is
        ' called for the logger. The SbsHlpDb fields are reached through the type name, so the
        ' values assigned by the most recent constructor are the ones every instance and
        ' DocumentoPrintPdf see.
        Me.gl_Settings = New WsSettings
        SbsHlpDb.mDbVersao = Me.gl_Settings.DBModo
        SbsHlpDb.mDbDataBase = Me.gl_Settings.DBBaseDados
        SbsHlpDb.mDbPassword = Me.gl_Settings.DBPassword
        SbsHlpDb.mDbServer = Me.gl_Settings.DBServer
        SbsHlpDb.mDbUserId = Me.gl_Settings.DBUser
        ' The logger gets the connection string built from the values just assigned, the company
        ' setting and the fixed text System.
        gl_Log = New SbsLogger(SbsHlpDb.DbSysBuildConnectionString, gl_Settings.ApiEmpresa, "System")


    End Sub

#End Region

#Region "Destructors"

    '
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    '
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Neither overload releases or clears a field; only the disposed flag changes.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
            End If
        End If
        Me.disposed = True
    End Sub

#End Region

#Region "Methods"

#Region "Public"

#Region "Documentos"

    ''' <summary>
    ''' Recebido um tipo de Documento, Nnnumero , Serie e Ano 
    ''' Devolve uma estrutura com as linhas e header do documento 
    ''' </summary>
    ''' <param name="Codigo">CAB[TPDOCUM]</param>
    ''' <param name="Numero">CAB[NNUMDOC]</param>
    ''' <param name="Serie">CAB[SERIE]</param>
    ''' <param name="Ano">CAB[ANO]</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentoGet(ByVal Codigo As String, ByVal Numero As Integer, ByVal Serie As String, ByVal Ano As Integer) As SbsDocumentoComercial


        ' Each step runs only while Type is still success, so the Type, Message and Erro of
        ' the first failing step are the ones returned.
        Dim oResp As New SbsDocumentoComercial
        Dim Res As SbsResult = Nothing
        Dim oApi As New SbsApi(gl_Settings.ApiPercursoLog, gl_Settings.AppVersao)
        Dim oCab As Object = Nothing    'Objecto BDES IApiTabela90  
        ' A new GUID tags each log entry of this call, so entries from calls that overlap can be
        ' told apart.
        Dim szId As String = Guid.NewGuid.ToString

        ' A GUID string in the default format has 36 characters, so it is cut to its first 30
        ' here.
        szId = IIf(szId.Length > 30, szId.Substring(0, 30), szId)
        gl_Log.WriteEntry("DocumentoGet INI " & szId & ":  Tipo=" & Codigo & " Numero=" & Numero.ToString & " Serie=" & Serie & " Ano=" & Ano.ToString, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Try

            ' The semaphore is taken before Inicializar. When it cannot be taken, Type becomes
            ' error and every later step is skipped, but the Finally block still runs.
            If oApi.Semaforo_SetRed = False Then
                oResp.Type = EnumResultType.error
                oResp.Message = "DocumentoGet Erro : " & szId & ":  Não foi possivel bloquear semaforo."
                gl_Log.WriteEntry(oResp.Message, SbsLogger.LogEntryType.EntryError, 22201, True)
            Else
                gl_Log.WriteEntry("Semaforo Bloqueado" & szId & ": ", SbsLogger.LogEntryType.EntryInformation, 22201, True)
            End If

            If oResp.Type = EnumResultType.success Then

                ' Inicializar opens the API session with the configured paths, company and two
                ' pairs of credentials. It runs only when the semaphore was taken.
                Res = oApi.Inicializar(gl_Settings.ApiPercursoWin, gl_Settings.ApiPercursoLog, gl_Settings.ApiEmpresa, gl_Settings.ApiUser, gl_Settings.ApiPassWord, gl_Settings.ApiUserAlt, gl_Settings.ApiPassWordAlt)
                oResp.Type = Res.Type
                oResp.Message = Res.Message
                oResp.Erro = Res.Erro
                gl_Log.WriteEntry("DocumentoGet 2 " & szId & ": " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

                ' A warning from Inicializar counts as success so the read goes on. Message keeps
                ' the warning text until the next step overwrites it.
                If oResp.Type = EnumResultType.warning Then
                    oResp.Type = EnumResultType.success
                End If

            End If


            If oResp.Type = EnumResultType.success Then
                ' DocComercialLer reports its outcome through oApi.Estado, not through its return
                ' value, so Type, Message and Erro are read from there. oCab is kept for the
                ' release in Finally whatever the outcome.
                oCab = oApi.DocComercialLer(Codigo, Numero, Serie, Ano)
                oResp.Type = oApi.Estado.Type
                oResp.Message = oApi.Estado.Message
                oResp.Erro = oApi.Estado.Erro
            End If

            If oResp.Type = EnumResultType.success Then
                ' oResp is both the result and the target. The header translator writes into
                ' oResp.DocHeader and the line translator appends to oResp.DocLines. If either is
                ' Nothing, the translator's catch turns the exception into an error result.
                Res = TranslateCabApiToCabContrato(oCab, oResp)
                oResp.Type = Res.Type
                oResp.Message = Res.Message
                oResp.Erro = Res.Erro
            End If
            If oResp.Type = EnumResultType.success Then
                ' Lines are appended without clearing DocLines first; here oResp is new, so the
                ' list holds only the lines just read.
                Res = TranslateLinhasApiToLinhasContrato(oCab, oResp)
                oResp.Type = Res.Type
                oResp.Message = Res.Message
                oResp.Erro = Res.Erro
            End If

        Catch ex As Exception

            ' Any exception in the steps above ends up here. The message repeats the document key
            ' and the call's szId, followed by the inner exception's message when there is one.
            oResp.Type = EnumResultType.error
            oResp.Erro = ex.HResult
            oResp.Message = "DocumentoGet Erro:: " & szId & ":  Tipo=" & Codigo & " Numero=" & Numero.ToString & " Serie=" & Serie & " Ano=" & Ano.ToString & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then
                oResp.Message = oResp.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(oResp.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally
            ' Release and Terminar run on every path, including when Inicializar never ran because
            ' the semaphore could not be taken.
            oApi.GenericReleaseApiObject(oCab)
            oApi.Terminar()
            ' SetGreen runs even when SetRed failed. If the release fails, the result becomes
            ' error and Message is replaced, even after a successful read.
            If oApi.Semaforo_SetGreen = False Then
                oResp.Type = EnumResultType.error
                oResp.Message = "DocumentoGet Erro : " & szId & ":  Não foi possivel desbloquear semaforo."
                gl_Log.WriteEntry(oResp.Message, SbsLogger.LogEntryType.EntryError, 22201, True)
            Else
                gl_Log.WriteEntry("Semarofo desbloqueado" & szId & ": ", SbsLogger.LogEntryType.EntryInformation, 22201, True)
            End If

            ' Close runs after the release attempt, whether SetGreen succeeded or not.
            oApi.Semaforo_Close()

        End Try

        gl_Log.WriteEntry("DocumentoGet FIM " & szId & ": " & DataClassToString(GetType(SbsDocumentoComercial), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
        Return oResp

    End Function

    ''' <summary>
    ''' Lança documento ERP via API BDE
    ''' </summary>
    ''' <param name="Header"></param>
    ''' <param name="Linhas"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentoInsertEx(ByVal Header As String, ByVal Linhas As String) As SbsResult
        ' Builds a new document from two delimited strings instead of an SbsDocumentoComercial.
        ' Header is split on Chr(254); Linhas is split into lines on Chr(255) and each line on
        ' Chr(254). No semaphore is taken here, unlike DocumentoInsert, and nothing is read back
        ' into a structure.
        Dim oResp As New SbsResult
        Dim Resp As SbsResult

        Dim oApiResp As SbsResult = Nothing
        Dim oApi As New SbsApi(gl_Settings.ApiPercursoLog, gl_Settings.AppVersao)
        Dim oDocApi As Object = Nothing    'Objecto BDES IApidocIComCabecDoc


        gl_Log.WriteEntry("DocumentoInsertEx INI " & " Header=" & Header & " Linhas=" & Linhas, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try


            oApiResp = oApi.Inicializar(gl_Settings.ApiPercursoWin, gl_Settings.ApiPercursoLog, gl_Settings.ApiEmpresa, gl_Settings.ApiUser, gl_Settings.ApiPassWord, gl_Settings.ApiUserAlt, gl_Settings.ApiPassWordAlt)
            oResp.Type = oApiResp.Type
            oResp.Message = oApiResp.Message
            oResp.Erro = oApiResp.Erro

            ' A warning from Inicializar is not turned into success here. Every later step is then
            ' skipped and the warning is returned as it came.
            If oResp.Type = EnumResultType.success Then
                ' DocComercialAlocar gives an empty API document. When it returns Nothing, error
                ' 100001 is set so that no later step touches it.
                oDocApi = oApi.DocComercialAlocar()

                'Verifica se alocou objecto
                If IsNothing(oDocApi) Then
                    oResp.Type = EnumResultType.error
                    oResp.Message = "Não foi possivel alocar Documento Comercial"
                    oResp.Erro = 100001
                End If
            End If

            If oResp.Type = EnumResultType.success Then
                ' Only Type and Message are copied from a failing translation; Erro keeps the
                ' value set from Inicializar.
                Resp = TranslateCabContratoEmStringToCabApi(oDocApi, Header)
                If Resp.Type <> EnumResultType.success Then
                    oResp.Type = Resp.Type
                    oResp.Message = Resp.Message
                End If
            End If

            If oResp.Type = EnumResultType.success Then
                ' The same line parser serves all three string-based insert methods; only the
                ' header parsing differs between them.
                Resp = CopyFromLinhasContratoEmStringToLinhasApi(oApi, oDocApi, Linhas)
                If Resp.Type <> EnumResultType.success Then
                    oResp.Type = Resp.Type
                    oResp.Message = Resp.Message
                End If
            End If

            If oResp.Type = EnumResultType.success Then
                Dim nOrigem As Integer = 0
                ' nOrigem is Preparacao for a certified document type and NaoAplicavel
                ' otherwise. It is passed as the second argument to DocComercialFinalizar.
                If oDocApi.IsDocumentoCertificacao Then
                    nOrigem = SbsApi.NextOrigemDocumento.Preparacao
                Else
                    nOrigem = SbsApi.NextOrigemDocumento.NaoAplicavel
                End If
                Resp = oApi.DocComercialFinalizar(oDocApi, nOrigem, True, gl_Settings.DocEncFinaliza)
                If Resp.Type = EnumResultType.success Then
                    ' On success Message becomes TipoDocumento|Serie|NossoNoDocumento|Ano, read
                    ' from oDocApi.cab after DocComercialFinalizar, for example FT|A|152|<ano>.
                    oResp.Message = oDocApi.cab.TipoDocumento & "|" & oDocApi.cab.Serie & "|" & oDocApi.cab.NossoNoDocumento & "|" & oDocApi.cab.Ano
                    oResp.Type = EnumResultType.success
                Else
                    oResp.Type = Resp.Type
                    oResp.Message = Resp.Message
                End If
            End If

        Catch ex As Exception

            oResp.Type = EnumResultType.error
            ' The raw Header and Linhas strings go into the error message and the log, so the
            ' failing input can be seen in full.
            oResp.Message = "DocumentoInsertEx Erro:: " & " Header=" & Header & " Linhas=" & Linhas & vbCrLf & ex.Message
            oResp.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                oResp.Message = oResp.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(oResp.Message, SbsLogger.LogEntryType.EntryError, True)

        Finally
            ' The allocated document is released and the session ended on every path, including
            ' after an exception.
            oApi.GenericReleaseApiObject(oDocApi)
            oApi.Terminar()
        End Try

        gl_Log.WriteEntry("DocumentoInsertEx FIM " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
        Return oResp

    End Function

    Public Function DocumentoInsertExVelvano(ByVal Header As String, ByVal Linhas As String) As SbsResult
        ' Same flow as DocumentoInsertEx. Only the header translator differs: it needs twelve
        ' fields and also sets shipping mode, payment mode, sale-to name and address, and
        ' VossoNoDocumento.
        Dim oResp As New SbsResult
        Dim Resp As SbsResult

        Dim oApiResp As SbsResult = Nothing
        Dim oApi As New SbsApi(gl_Settings.ApiPercursoLog, gl_Settings.AppVersao)
        Dim oDocApi As Object = Nothing    'Objecto BDES IApidocIComCabecDoc

        gl_Log.WriteEntry("DocumentoInsertExVelvano INI " & " Header=" & Header & " Linhas=" & Linhas, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Try

            oApiResp = oApi.Inicializar(gl_Settings.ApiPercursoWin, gl_Settings.ApiPercursoLog, gl_Settings.ApiEmpresa, gl_Settings.ApiUser, gl_Settings.ApiPassWord, gl_Settings.ApiUserAlt, gl_Settings.ApiPassWordAlt)
            oResp.Type = oApiResp.Type
            oResp.Message = oApiResp.Message
            oResp.Erro = oApiResp.Erro

            If oResp.Type = EnumResultType.success Then
                oDocApi = oApi.DocComercialAlocar()
                'Verifica se alocou objecto
                If IsNothing(oDocApi) Then
                    oResp.Type = EnumResultType.error
                    oResp.Message = "Não foi possivel alocar Documento Comercial"
                    oResp.Erro = 100001
                End If
            End If

            If oResp.Type = EnumResultType.success Then

                Resp = TranslateCabContratoEmStringToCabApiVelvano(oDocApi, Header)
                If Resp.Type <> EnumResultType.success Then
                    oResp.Type = Resp.Type
                    oResp.Message = Resp.Message
                End If

            End If

            If oResp.Type = EnumResultType.success Then
                Resp = CopyFromLinhasContratoEmStringToLinhasApi(oApi, oDocApi, Linhas)
                If Resp.Type <> EnumResultType.success Then
                    oResp.Type = Resp.Type
                    oResp.Message = Resp.Message
                End If
            End If

            If oResp.Type = EnumResultType.success Then
                Dim nOrigem As Integer = 0
                If oDocApi.IsDocumentoCertificacao Then
                    nOrigem = SbsApi.NextOrigemDocumento.Preparacao
                Else
                    nOrigem = SbsApi.NextOrigemDocumento.NaoAplicavel
                End If
                Resp = oApi.DocComercialFinalizar(oDocApi, nOrigem, True, gl_Settings.DocEncFinaliza)
                If Resp.Type = EnumResultType.success Then
                    oResp.Message = oDocApi.cab.TipoDocumento & "|" & oDocApi.cab.Serie & "|" & oDocApi.cab.NossoNoDocumento & "|" & oDocApi.cab.Ano
                    oResp.Type = EnumResultType.success
                Else
                    oResp.Type = Resp.Type
                    oResp.Message = Resp.Message
                End If
            End If

        Catch ex As Exception

            oResp.Type = EnumResultType.error
            oResp.Message = "DocumentoInsertExVelvano Erro:: " & " Header=" & Header & " Linhas=" & Linhas & vbCrLf & ex.Message
            oResp.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                oResp.Message = oResp.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(oResp.Message, SbsLogger.LogEntryType.EntryError, True)

        Finally
            oApi.GenericReleaseApiObject(oDocApi)
            oApi.Terminar()
        End Try

        gl_Log.WriteEntry("DocumentoInsertExVelvano FIM " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
        Return oResp

    End Function

    Public Function DocumentoInsertExLions(ByVal Header As String, ByVal Linhas As String) As SbsResult
        ' Identical to DocumentoInsertExVelvano, except that
        ' TranslateCabContratoEmStringToCabApiLions parses the header.
        Dim oResp As New SbsResult
        Dim Resp As SbsResult

        Dim oApiResp As SbsResult = Nothing
        Dim oApi As New SbsApi(gl_Settings.ApiPercursoLog, gl_Settings.AppVersao)
        Dim oDocApi As Object = Nothing    'Objecto BDES IApidocIComCabecDoc

        gl_Log.WriteEntry("DocumentoInsertExLions INI " & " Header=" & Header & " Linhas=" & Linhas, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Try

            oApiResp = oApi.Inicializar(gl_Settings.ApiPercursoWin, gl_Settings.ApiPercursoLog, gl_Settings.ApiEmpresa, gl_Settings.ApiUser, gl_Settings.ApiPassWord, gl_Settings.ApiUserAlt, gl_Settings.ApiPassWordAlt)
            oResp.Type = oApiResp.Type
            oResp.Message = oApiResp.Message
            oResp.Erro = oApiResp.Erro

            If oResp.Type = EnumResultType.success Then
                oDocApi = oApi.DocComercialAlocar()
                'Verifica se alocou objecto
                If IsNothing(oDocApi) Then
                    oResp.Type = EnumResultType.error
                    oResp.Message = "Não foi possivel alocar Documento Comercial"
                    oResp.Erro = 100001
                End If
            End If

            If oResp.Type = EnumResultType.success Then

                Resp = TranslateCabContratoEmStringToCabApiLions(oDocApi, Header)
                If Resp.Type <> EnumResultType.success Then
                    oResp.Type = Resp.Type
                    oResp.Message = Resp.Message
                End If

            End If

            If oResp.Type = EnumResultType.success Then
                Resp = CopyFromLinhasContratoEmStringToLinhasApi(oApi, oDocApi, Linhas)
                If Resp.Type <> EnumResultType.success Then
                    oResp.Type = Resp.Type
                    oResp.Message = Resp.Message
                End If
            End If

            If oResp.Type = EnumResultType.success Then
                Dim nOrigem As Integer = 0
                If oDocApi.IsDocumentoCertificacao Then
                    nOrigem = SbsApi.NextOrigemDocumento.Preparacao
                Else
                    nOrigem = SbsApi.NextOrigemDocumento.NaoAplicavel
                End If
                Resp = oApi.DocComercialFinalizar(oDocApi, nOrigem, True, gl_Settings.DocEncFinaliza)
                If Resp.Type = EnumResultType.success Then
                    oResp.Message = oDocApi.cab.TipoDocumento & "|" & oDocApi.cab.Serie & "|" & oDocApi.cab.NossoNoDocumento & "|" & oDocApi.cab.Ano
                    oResp.Type = EnumResultType.success
                Else
                    oResp.Type = Resp.Type
                    oResp.Message = Resp.Message
                End If
            End If

        Catch ex As Exception

            oResp.Type = EnumResultType.error
            oResp.Message = "DocumentoInsertExLions Erro:: " & " Header=" & Header & " Linhas=" & Linhas & vbCrLf & ex.Message
            oResp.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                oResp.Message = oResp.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(oResp.Message, SbsLogger.LogEntryType.EntryError, True)

        Finally
            oApi.GenericReleaseApiObject(oDocApi)
            oApi.Terminar()
        End Try

        gl_Log.WriteEntry("DocumentoInsertExLions FIM " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
        Return oResp

    End Function

    Public Function DocumentoAlocar() As SbsDocumentoComercial

        ' Returns a new, unsaved document carrying whatever its constructor sets. Nothing is read
        ' from the API or the database.
        Dim oResp As New SbsDocumentoComercial


        gl_Log.WriteEntry("DocumentoAlocar ", SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Return oResp
    End Function

    Public Function DocumentoAlocarLinha() As SbsDocumentoComercialLin

        Dim oResp As SbsDocumentoComercialLin = Nothing

        gl_Log.WriteEntry("DocumentoAlocarLinha ", SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        ' A new line for the caller to fill and pass to DocumentoAdicionarLinha.
        oResp = New SbsDocumentoComercialLin
        'Se necessário definir valores Default

        Return oResp
    End Function

    Public Function DocumentoAlocarLoteLinha() As SbsDocumentoComercialLoteLin

        Dim oResp As SbsDocumentoComercialLoteLin = Nothing

        gl_Log.WriteEntry("DocumentoAlocarLoteLinha ", SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        ' A new lot line for the caller to fill and pass to DocumentoAdicionarLoteLinha.
        oResp = New SbsDocumentoComercialLoteLin
        'Se necessário definir valores Default

        Return oResp
    End Function


    ''' <summary>
    ''' Adiciona linha de documento comercial à estrutura.
    ''' Apenas na estrutura do Docuemnot comercial não na BDE
    ''' </summary>
    ''' <param name="Doc"></param>
    ''' <param name="ln"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentoAdicionarLinha(ByRef Doc As SbsDocumentoComercial, ByVal ln As SbsDocumentoComercialLin) As SbsResult


        ' Adds the line only to the in-memory document; nothing reaches the ERP until
        ' DocumentoInsert. A null Doc or line returns error and changes nothing. DocLines must
        ' already exist, otherwise the exception is caught and returned as error.
        Dim oResp As New SbsResult


        gl_Log.WriteEntry("DocumentoAdicionarLinha INI " & DataClassToString(GetType(SbsDocumentoComercial), Doc), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Try

            ' The checks run in order, so a null Doc reports only the document message even when
            ' ln is also null.
            If IsNothing(Doc) Then
                oResp.Type = EnumResultType.error
                oResp.Message = "Documento não está alocado. "
            End If
            If oResp.Type = EnumResultType.success Then
                If IsNothing(ln) Then
                    oResp.Type = EnumResultType.error
                    oResp.Message = "Linha não está alocada."
                End If
            End If

            If oResp.Type = EnumResultType.success Then
                Doc.DocLines.Add(ln)
            End If

        Catch ex As Exception

            oResp.Type = EnumResultType.error
            oResp.Erro = ex.HResult
            oResp.Message = "DocumentoAdicionarLinha Erro:: " & DataClassToString(GetType(SbsDocumentoComercial), Doc) & vbCrLf & DataClassToString(GetType(SbsDocumentoComercialLin), ln) & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then
                oResp.Message = oResp.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(oResp.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        gl_Log.WriteEntry("DocumentoAdicionarLinha FIM " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
        Return oResp
    End Function


    ''' <summary>
    ''' Adiciona linha de documento comercial à estrutura.
    ''' Apenas na estrutura do Docuemnot comercial não na BDE
    ''' </summary>
    ''' <param name="Doc"></param>
    ''' <param name="ln"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentoAdicionarLoteLinha(ByRef Doc As SbsDocumentoComercial, ByVal ln As SbsDocumentoComercialLoteLin) As SbsResult


        ' Adds a lot line to Doc.DocLotes. The lot refers to a document line through its
        ' LinhaComercial number, which is not checked against DocLines here.
        Dim oResp As New SbsResult

        gl_Log.WriteEntry("DocumentoAdicionarLoteLinha INI " & DataClassToString(GetType(SbsDocumentoComercialLoteLin), ln), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Try

            If IsNothing(Doc) Then
                oResp.Type = EnumResultType.error
                oResp.Message = "Documento não está alocado. "
            End If
            If oResp.Type = EnumResultType.success Then
                If IsNothing(ln) Then
                    oResp.Type = EnumResultType.error
                    oResp.Message = "Linha não está alocada."
                End If
            End If
            If oResp.Type = EnumResultType.success Then
                If IsNothing(Doc.DocLotes) Then
                    gl_Log.WriteEntry("DocumentoAdicionarLoteLinha PROC LOtes não inicializados", SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
                    ' The list is created on first use, so a document that never receives lots
                    ' keeps DocLotes as Nothing. TranslateLotesContratoToLotesApi treats that as
                    ' no lots.
                    Doc.DocLotes = New List(Of SbsDocumentoComercialLoteLin)
                End If
                Doc.DocLotes.Add(ln)
            End If

        Catch ex As Exception

            oResp.Type = EnumResultType.error
            oResp.Erro = ex.HResult
            oResp.Message = "DocumentoAdicionarLoteLinha Erro:: " & DataClassToString(GetType(SbsDocumentoComercial), Doc) & vbCrLf & DataClassToString(GetType(SbsDocumentoComercialLin), ln) & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then
                oResp.Message = oResp.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(oResp.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        gl_Log.WriteEntry("DocumentoAdicionarLoteLinha FIM " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
        Return oResp

    End Function


    ''' <summary>
    ''' Inserir/atualizar um documento
    ''' </summary>
    ''' <param name="Doc"></param>
    ''' <returns></returns>
    ''' <remarks>Muda estado do PO para SP</remarks>
    Public Function DocumentoInsert(ByRef Doc As SbsDocumentoComercial) As SbsResult

        ' Sends a document built in memory to the API. When finalizing succeeds, the saved header
        ' and lines are read back into Doc, so the caller sees the assigned number and the values
        ' the API worked out. The steps are semaphore, Inicializar, allocation, header, lines,
        ' lots, finalize and read-back, each run only while Type is success. Doc is changed in
        ' place: the header translation writes defaults into DocHeader, and DocLines is replaced
        ' by the lines as saved.
        Dim oResp As New SbsResult
        Dim oDocApi As Object = Nothing    'Objecto BDES IApidocIComCabecDoc
        Dim oApiResp As SbsResult = Nothing
        Dim oApi As New SbsApi(gl_Settings.ApiPercursoLog, gl_Settings.AppVersao)
        Dim szId As String = Guid.NewGuid.ToString
        ' Cut to 30 characters, as in DocumentoGet.
        szId = IIf(szId.Length > 30, szId.Substring(0, 30), szId)
        gl_Log.WriteEntry("DocumentoInsert INI" & szId & ": Versao " & gl_Settings.AppVersao, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
        ' The document dump is written only in debug mode and only when Doc exists.
        LogDocumento((gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug) AndAlso Doc IsNot Nothing, "DocumentoInsert INI", Doc)

        Try

            ' A null Doc marks error, but the semaphore is still taken here and released in
            ' Finally.
            If IsNothing(Doc) Then
                oResp.Type = EnumResultType.error
                oResp.Message = "Documento não está alocado "
                gl_Log.WriteEntry("DocumentoInsert 1 " & szId & ": " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
            End If

            If oApi.Semaforo_SetRed = False Then
                oResp.Type = EnumResultType.error
                oResp.Message = "DocumentoInsert Erro : " & szId & ":  Não foi possivel bloquear semaforo."
                gl_Log.WriteEntry(oResp.Message, SbsLogger.LogEntryType.EntryError, 22201, True)
            Else
                gl_Log.WriteEntry("Semaforo Bloqueado" & szId & ": ", SbsLogger.LogEntryType.EntryInformation, 22201, True)
            End If

            If oResp.Type = EnumResultType.success Then
                oApiResp = oApi.Inicializar(gl_Settings.ApiPercursoWin, gl_Settings.ApiPercursoLog, gl_Settings.ApiEmpresa, gl_Settings.ApiUser, gl_Settings.ApiPassWord, gl_Settings.ApiUserAlt, gl_Settings.ApiPassWordAlt)
                oResp.Type = oApiResp.Type
                oResp.Message = oApiResp.Message
                oResp.Erro = oApiResp.Erro

                gl_Log.WriteEntry("DocumentoInsert 2 " & szId & ": " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))


                ' As in DocumentoGet, a warning from Inicializar is accepted and the insert goes
                ' on.
                If oResp.Type = EnumResultType.warning Then
                    oResp.Type = EnumResultType.success
                End If
            End If

            If oResp.Type = EnumResultType.success Then
                ' A Nothing document from the API gets the same error code 100001 used by the
                ' string-based insert methods.
                oDocApi = oApi.DocComercialAlocar()

                'Verifica se alocou objecto
                If IsNothing(oDocApi) Then
                    oResp.Type = EnumResultType.error
                    oResp.Message = "Não foi possivel alocar Documento Comercial"
                    oResp.Erro = 100001
                    gl_Log.WriteEntry("DocumentoInsert 3 " & szId & ": " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
                End If
            End If

            If oResp.Type = EnumResultType.success Then
                ' Each translator returns its own result, and all three fields are copied from it,
                ' so the returned Erro is that of the step that failed.
                oApiResp = TranslateCabContratoToCabApi(oApi, Doc, oDocApi)
                oResp.Type = oApiResp.Type
                oResp.Message = oApiResp.Message
                oResp.Erro = oApiResp.Erro
            End If

            If oResp.Type = EnumResultType.success Then
                oApiResp = TranslateLinhasContratoToLinhasApi(oApi, Doc, oDocApi)
                oResp.Type = oApiResp.Type
                oResp.Message = oApiResp.Message
                oResp.Erro = oApiResp.Erro
            End If

            If oResp.Type = EnumResultType.success Then
                ' Lots are sent after the lines; each lot names its document line through
                ' NumeroLinhaDocComercial.
                oApiResp = TranslateLotesContratoToLotesApi(oApi, Doc, oDocApi)
                oResp.Type = oApiResp.Type
                oResp.Message = oApiResp.Message
                oResp.Erro = oApiResp.Erro
            End If

            If oResp.Type = EnumResultType.success Then
                Dim nOrigem As Integer = 0
                If oDocApi.IsDocumentoCertificacao Then
                    nOrigem = SbsApi.NextOrigemDocumento.Preparacao
                Else
                    nOrigem = SbsApi.NextOrigemDocumento.NaoAplicavel
                End If
                ' nOrigem is Preparacao for a certified document type and NaoAplicavel
                ' otherwise. DocEncFinaliza comes from the settings.
                oApiResp = oApi.DocComercialFinalizar(oDocApi, nOrigem, True, gl_Settings.DocEncFinaliza)
                ' All three fields are copied here, so a finalize error also carries the API's
                ' Erro.
                oResp.Type = oApiResp.Type
                oResp.Message = oApiResp.Message
                oResp.Erro = oApiResp.Erro

                gl_Log.WriteEntry("DocumentoInsert 6 " & szId & ": " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

                If oResp.Type = EnumResultType.success Then
                    ' The read-back uses the same translators as DocumentoGet on the finalized
                    ' oDocApi, so Doc now carries the values the API assigned, such as Numero.
                    oApiResp = TranslateCabApiToCabContrato(oDocApi, Doc)
                    oResp.Type = oApiResp.Type
                    oResp.Message = oApiResp.Message
                    oResp.Erro = oApiResp.Erro
                    If oResp.Type = EnumResultType.success Then
                        ' DocLines is cleared first because TranslateLinhasApiToLinhasContrato
                        ' appends. Without the clear, each line would appear twice: once as sent
                        ' and once as saved with status Gravada.
                        Doc.DocLines.Clear()
                        oApiResp = TranslateLinhasApiToLinhasContrato(oDocApi, Doc)
                        oResp.Type = oApiResp.Type
                        oResp.Message = oApiResp.Message
                        oResp.Erro = oApiResp.Erro
                        If oResp.Type = EnumResultType.success Then
                        Else
                            ' A failed line read-back is copied onto Doc's own Type, Message and
                            ' Erro as well as into the result. A successful path does not set
                            ' those fields here.
                            Doc.Type = oResp.Type
                            Doc.Message = oResp.Message
                            Doc.Erro = oResp.Erro
                            gl_Log.WriteEntry("DocumentoInsert 6.1 " & szId & ": " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
                        End If
                    Else
                        Doc.Type = oResp.Type
                        Doc.Message = oResp.Message
                        Doc.Erro = oResp.Erro
                        gl_Log.WriteEntry("DocumentoInsert 6.2 " & szId & ": " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
                    End If
                Else
                    ' Only a finalize failure or a read-back failure is mirrored onto Doc;
                    ' failures in earlier steps show only in the returned result.
                    Doc.Type = oResp.Type
                    Doc.Message = oResp.Message
                    Doc.Erro = oResp.Erro
                    gl_Log.WriteEntry("DocumentoInsert 6.3 " & szId & ": " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

                End If
            End If

        Catch ex As Exception
            oResp.Type = EnumResultType.error
            oResp.Erro = ex.HResult
            ' The catch message carries the call's szId but, unlike DocumentoGet, not the document
            ' key.
            oResp.Message = "DocumentoIns Erro : " & szId & ": " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                oResp.Message = oResp.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(oResp.Message & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryError, True)

        Finally
            ' Same cleanup order as DocumentoGet: release the document, Terminar, release the
            ' semaphore, then close it.
            oApi.GenericReleaseApiObject(oDocApi)
            oApi.Terminar()
            ' SetGreen runs even when SetRed failed. If it fails, the result becomes error and
            ' Message is replaced, even after a successful insert.
            If oApi.Semaforo_SetGreen = False Then
                oResp.Type = EnumResultType.error
                oResp.Message = "DocumentoInsert Erro : " & szId & ":  Não foi possivel desbloquear semaforo."
                gl_Log.WriteEntry(oResp.Message, SbsLogger.LogEntryType.EntryError, 22201, True)
            Else
                gl_Log.WriteEntry("Semarofo desbloqueado" & szId & ": ", SbsLogger.LogEntryType.EntryInformation, 22201, True)
            End If

            oApi.Semaforo_Close()

        End Try
        gl_Log.WriteEntry("DocumentoInsert FIM " & szId & ": " & DataClassToString(GetType(SbsResult), oResp), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
        LogDocumento((gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug), "DocumentoInsert FIM" & szId & ": ", Doc)
        Return oResp
    End Function

    ''' <summary>
    ''' Devolve a data do último documento
    ''' </summary>
    ''' <param name="TipoDoc"></param>
    ''' <param name="Serie"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentosUltimaData(ByVal TipoDoc As String, ByVal Serie As String) As SbsResult

        ' Returns the date of the most recent document of the type and series as text in Message,
        ' leaving Type as success. When no document exists, no row is read and Message keeps the
        ' value a new SbsResult has.
        Dim Res As New SbsResult

        gl_Log.WriteEntry("DocumentosUltimaData INI TipoDoc=" & TipoDoc & " Serie=" & Serie, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
        Try
            Dim DtTmpCab As DataTable = Nothing     'Bufferes BDE para preencher

            ' The first row returned by DocGcCabMaisRecente is taken as the latest document.
            DtTmpCab = SbsHlpDb.DocGcCabMaisRecente(TipoDoc, Serie)
            If DtTmpCab.Rows.Count > 0 Then
                'Preenche o objecto com os dados do CAB original.
                Dim CabData As DataRow = DtTmpCab.Rows(0)
                ' A null DATA gives '', the fallback passed to NotNull.
                Res.Message = SbsHlpDb.NotNull(CabData.Item("DATA"), "")

            End If
        Catch ex As Exception

            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "DocumentosUltimaData Erro:: " & " TipoDoc=" & TipoDoc & " Serie=" & Serie & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(Res.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally
        End Try
        gl_Log.WriteEntry("DocumentosUltimaData INI", SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
        Return Res
    End Function


    ''' <summary>
    ''' DevolveLinhas De documentos que influenciam nas linhas recebidas.
    ''' Recebe  as linhas de uma componente 
    ''' Preenche a estrutura interna LinhaDeSatisfacao 
    ''' </summary>
    ''' <param name="Codigo">CAB[TPDOCUM]</param>
    ''' <param name="Numero">CAB[NNUMDOC]</param>
    ''' <param name="Serie">CAB[SERIE]</param>
    ''' <param name="Ano">CAB[ANO]</param>
    ''' <param name="LnsCIN">Lista de Linhas que podem condicionar as linhas satisfeitas</param>
    ''' <returns>As lista Linhas e Lotes que satisfazem o Pdido de compra</returns>
    ''' <remarks></remarks>
    Public Function DocumentoLinhasQueSatisfazem(ByVal Codigo As String, ByVal Numero As Integer, ByVal Serie As String, ByVal Ano As Integer, ByVal LnsCIN As SbsLinhasSatisfacao) As SbsResult
        ' Fills LnsCIN with the lines that satisfy the given document, one SbsLinhaDeSatisfacao
        ' per row. It also adds the lots used by each distinct source document among those rows.
        ' The returned result reports only success or the exception; the data travels through
        ' LnsCIN.
        Dim Res As New SbsResult

        gl_Log.WriteEntry("DocumentoLinhasQueSatisfazem Inicio ", SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Try
            gl_Log.WriteEntry("DocumentoLinhasQueSatisfazem 1  " & Codigo & "-" & Serie & "-" & Numero.ToString & "-" & Ano.ToString, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

            Dim TmpLns As DataTable = Nothing     'Bufferes BDE para preencher
            Dim TmpLoteLns As DataTable = Nothing     'Bufferes BDE para preencher

            TmpLns = SbsHlpDb.LinhasQueSatisfazem(Codigo, Numero, Serie, Ano)
            gl_Log.WriteEntry("DocumentoLinhasQueSatisfazem Nº Linhas que satisfazem  " & TmpLns.Rows.Count.ToString, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

            ' With no rows LnsCIN is left as it was, so lists from an earlier call are kept. The
            ' lists are created and cleared only when at least one row is found.
            If TmpLns.Rows.Count > 0 Then

                ' LnsCIN itself must not be Nothing; a null argument raises an exception here,
                ' which the catch turns into an error result.
                If IsNothing(LnsCIN.Linhas) Then
                    LnsCIN.Linhas = New List(Of SbsLinhaDeSatisfacao)
                End If

                If IsNothing(LnsCIN.Lotes) Then
                    LnsCIN.Lotes = New List(Of SbsDocumentoComercialLoteLinExt)
                End If
                LnsCIN.Linhas.Clear()
                LnsCIN.Lotes.Clear()


                For Each dr As DataRow In TmpLns.Rows

                    Dim ln As New SbsLinhaDeSatisfacao
                    ln.Ano = SbsHlpDb.NotNull(dr.Item("ANO"), 0)
                    ln.Artigo = SbsHlpDb.NotNull(dr.Item("ARTIGO"), 0)
                    ln.Data = SbsHlpDb.NotNull(dr.Item("DATA"), "")
                    ln.DocOriginalLinha = SbsHlpDb.NotNull(dr.Item("ORLIN"), 0)
                    ln.Linha = SbsHlpDb.NotNull(dr.Item("NUMLINHA"), 0)
                    ln.Message = ""
                    ln.Numero = SbsHlpDb.NotNull(dr.Item("NNUMDOC"), 0)
                    ln.Quantidade = SbsHlpDb.NotNull(dr.Item("QUANT"), 0)
                    ln.Serie = SbsHlpDb.NotNull(dr.Item("SERIE"), "")
                    ln.TipoDocumento = SbsHlpDb.NotNull(dr.Item("TPDOCUM"), "")
                    ln.Type = EnumResultType.success

                    LnsCIN.Linhas.Add(ln)
                Next


                'Processa os Lotes
                Dim lstCampos() = {"TPDOCUM", "SERIE", "NNUMDOC", "ANO"}
                ' ToTable with distinct set to True keeps one row per different combination of
                ' TPDOCUM, SERIE, NNUMDOC and ANO, so lots are read once per source document. For
                ' example, three lines from two documents give two DocumentoLotesUsados calls.
                Dim tTmp As DataTable = TmpLns.DefaultView.ToTable(True, lstCampos)

                For Each dr As DataRow In tTmp.Rows
                    Dim pOriTpDoc As String = SbsHlpDb.NotNull(dr.Item("TPDOCUM"), "")
                    Dim pOriNNumDoc As Integer = SbsHlpDb.NotNull(dr.Item("NNUMDOC"), 0)
                    Dim pOriSerie As String = SbsHlpDb.NotNull(dr.Item("SERIE"), "")
                    Dim pOriAno As Integer = SbsHlpDb.NotNull(dr.Item("ANO"), 0)
                    gl_Log.WriteEntry("DocumentoLinhasQueSatisfazem Lotes de  " & pOriTpDoc & "-" & pOriSerie & "-" & pOriNNumDoc.ToString & "-" & pOriAno.ToString, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

                    TmpLoteLns = SbsHlpDb.DocumentoLotesUsados(pOriTpDoc, pOriNNumDoc, pOriSerie, pOriAno)
                    gl_Log.WriteEntry("DocumentoLinhasQueSatisfazem Nº Linhas de Lotes  " & TmpLoteLns.Rows.Count.ToString, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

                    For Each rows As DataRow In TmpLoteLns.Rows
                        ' The key fields come from the distinct row and the rest from the lot row.
                        ' Fornecedor is set to '' because no supplier column is read.
                        Dim LoteLn As New SbsDocumentoComercialLoteLinExt
                        LoteLn.Ano = pOriAno
                        LoteLn.Armazem = SbsHlpDb.NotNull(rows.Item("ARMAZEM"), "")
                        LoteLn.Artigo = SbsHlpDb.NotNull(rows.Item("ARTIGO"), "")
                        LoteLn.CodigoLote = SbsHlpDb.NotNull(rows.Item("CODLOT"), "")
                        LoteLn.DataEntrada = SbsHlpDb.NotNull(rows.Item("DATA"), "")
                        LoteLn.DataValidade = SbsHlpDb.NotNull(rows.Item("VALIDADE"), "")
                        LoteLn.Fornecedor = ""
                        LoteLn.LinhaComercial = SbsHlpDb.NotNull(rows.Item("NUMLINHA"), 0)
                        LoteLn.Numero = pOriNNumDoc
                        LoteLn.Quantidade = SbsHlpDb.NotNull(rows.Item("QUANT"), 0)
                        LoteLn.Serie = pOriSerie
                        LoteLn.TipoDocumento = pOriTpDoc
                        LoteLn.VossoLote = SbsHlpDb.NotNull(rows.Item("VOSSLOTE"), "")
                        ' Every lot row of the source document is added, not only the rows tied to
                        ' the lines found in TmpLns.
                        LnsCIN.Lotes.Add(LoteLn)
                    Next
                Next

            End If

        Catch ex As Exception
            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "DocumentoLinhasQueSatisfazem Erro : " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(Res.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try
        gl_Log.WriteEntry("DocumentoLinhasQueSatisfazem Fim ", SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Return Res


    End Function

    Public Function LoteMaxCode() As Long

        ' Returns the highest lot code as a number, or 0 when no row comes back, MAXLOTE is null
        ' or not an integer, or the query throws. For example '0042' gives 42 and 'L0042' gives 0;
        ' a caller cannot tell these cases from a real 0.
        Dim Res As Long = 0

        Try

            Dim TmpLns As DataTable = Nothing     'Bufferes BDE para preencher

            TmpLns = SbsHlpDb.LotesMaxCodigo
            If TmpLns.Rows.Count > 0 Then
                Dim ln As DataRow = TmpLns.Rows(0)
                Dim Tmp As String = SbsHlpDb.NotNull(ln.Item("MAXLOTE"), "")
                Long.TryParse(Tmp, Res)

            End If

        Catch ex As Exception

        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Actualiza SE_Realocações em função do lançamento de um dto Comercial
    ''' LinhaOriginal tem o registo onde vai ser satisfeita a linha actual do documento.
    ''' </summary>
    ''' <param name="Doc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentoSatisfazerLinhas(ByVal Doc As SbsDocumentoComercial) As SbsResult

        ' For each line that has an article and an original document type, LinhasSatisfazer
        ' records its quantity against the original line given by tipo, número, linha, série and
        ' ano. Lines without either, such as free-text lines, are skipped. The first exception
        ' stops the loop and is returned as error; calls already made for earlier lines are not
        ' undone here.
        Dim Res As New SbsResult

        gl_Log.WriteEntry("DocumentoSatisfazerLinhas INI", SbsLogger.LogEntryType.EntryInformation, True)
        Try

            'Processar todos os registos do PO original que encontrou
            For Each ln As SbsDocumentoComercialLin In Doc.DocLines

                ' And evaluates both sides. A line whose Artigo is Nothing therefore throws at
                ' Trim, and the loop ends through the catch.
                If ln.Artigo.Trim <> "" And ln.DocOriginalTipo <> "" Then
                    gl_Log.WriteEntry("DocumentoSatisfazerLinhas antes " & DataClassToString(GetType(SbsDocumentoComercialLin), ln), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
                    ' Each call updates the original line in the database at once; this method
                    ' opens no transaction around the loop.
                    SbsHlpDb.LinhasSatisfazer(ln.DocOriginalTipo, ln.DocOriginalNumero, ln.DocOriginalLinha, ln.DocOriginalSerie, ln.DocOriginalAno, ln.Quantidade)
                    gl_Log.WriteEntry("DocumentoSatisfazerLinhas depois " & DataClassToString(GetType(SbsDocumentoComercialLin), ln), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))
                End If

            Next
        Catch ex As Exception

            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = IIf(Res.Message = "", "DocumentoSatisfazerLinhas Erro : " & ex.Message, Res.Message & vbCrLf & "DocumentoSatisfazerLinhas Erro : " & ex.Message)
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(Res.Message, SbsLogger.LogEntryType.EntryError, True)

        End Try

        gl_Log.WriteEntry("DocumentoSatisfazerLinhas FIM" & DataClassToString(GetType(SbsResult), Res), SbsLogger.LogEntryType.EntryInformation, True)
        Return Res
    End Function


    ''' <summary>
    ''' Recebido um tipo de Documento, Número , Serie e Ano 
    ''' Devolve um Documento PDF
    ''' </summary>
    ''' <param name="Tipo">CAB[TPDOCUM]</param>
    ''' <param name="Numero">CAB[NNUMDOC]</param>
    ''' <param name="Serie">CAB[SERIE]</param>
    ''' <param name="Ano">CAB[ANO]</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DocumentoPdfGet(ByVal Tipo As String, ByVal Numero As Long, ByVal Serie As String, ByVal Ano As Short) As SbsDocumentoComercialPdf

        ' Prints the document through DocumentoPrintPdf and returns the file name and the file's
        ' bytes as base64 in Imagem. ficheiroDestino is filled by DocumentoPrintPdf through ByRef
        ' and stays empty when the document is not found.
        Dim Res As New SbsDocumentoComercialPdf
        Dim ficheiroDestino As String = String.Empty

        gl_Log.WriteEntry("DocumentoPdfGet Inicio Tipo " & Tipo & " Numero " & Numero.ToString & " Serie " & Serie & " Ano " & Ano.ToString, SbsLogger.LogEntryType.EntryInformation, True)

        ' Set before the Try, so the result starts as success with an empty message.
        Res.Type = EnumResultType.success
        Res.Message = ""
        Try


            ' Numero (Long) and Ano (Short) are converted to Integer. A Numero above
            ' Integer.MaxValue raises OverflowException, which is caught below and returned as
            ' error.
            Dim rXkernel As SbsResult = Me.DocumentoPrintPdf(Tipo, Serie, Numero, Ano, ficheiroDestino)
            If rXkernel.Type = EnumResultType.success Then
                Dim parts() As String

                ' Name is the text after the last backslash: for D:\Saida\FT-A-12-<ano>.PDF it is
                ' FT-A-12-<ano>.PDF.
                parts = ficheiroDestino.Split("\")


                Res.Name = parts(parts.Length - 1)
                ' EncodeFile returns "" when it cannot read the file, so Imagem can be empty
                ' while Type is success.
                Res.Imagem = Me.EncodeFile(ficheiroDestino)

            Else
                gl_Log.WriteEntry("DocumentoPdfGet Erro : " & rXkernel.Message, SbsLogger.LogEntryType.EntryError, 22100, True)

            End If

            ' Type and Message come from DocumentoPrintPdf on both branches, so a print failure is
            ' returned with the print message.
            Res.Type = rXkernel.Type
            Res.Message = rXkernel.Message


        Catch ex As Exception
            Res.Type = EnumResultType.error
            Res.Message = "DocumentoPdfGet Erro : " & ex.Message

            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(Res.Message, SbsLogger.LogEntryType.EntryError, 22200, True)

        Finally
        End Try

        gl_Log.WriteEntry("DocumentoPdfGet Fim ", SbsLogger.LogEntryType.EntryInformation, True)
        Return Res

    End Function

#End Region

#End Region

#Region "Internal"


    Public Function DocumentoPrintPdf(ByVal tpdoc As String, ByVal serie As String, ByVal numero As Integer, ByVal ano As Integer, ByRef fichDestino As String) As SbsResult

        ' Looks up the document header and registers it in a print table for the configured user.
        ' It then runs a report that writes the PDF into DocOutPutPercurso. fichDestino is set
        ' before the report runs, so it holds the path even when the report fails; it is left
        ' unchanged when the document does not exist.
        Dim Res As New SbsResult

        Try

            ' The kernel's HelpDb connection fields are copied from the shared SbsHlpDb values on
            ' each call, so both libraries query the database set up in the constructor.
            velvovoKernel2022S.HelpDb.DbServer = SbsHlpDb.mDbServer
            velvovoKernel2022S.HelpDb.DbDataBase = SbsHlpDb.mDbDataBase
            velvovoKernel2022S.HelpDb.DbUserId = SbsHlpDb.mDbUserId
            velvovoKernel2022S.HelpDb.DbPassword = SbsHlpDb.mDbPassword
            ' Text values have single quotes doubled before they go into the filter; numero and
            ' ano are Integers and are inserted as numbers.
            Dim dt As DataTable = velvovoKernel2022S.HelpDb.DocGcCabGenericGet("TPDOC='" & Replace(tpdoc, "'", "''") & "' AND SERIE ='" & Replace(serie, "'", "''") & "' AND NNUMDOC=" & numero & " AND ANO=" & ano & " ", "")

            'SE não encontrou documento anula tudo
            If dt.Rows.Count = 0 Then
                Res.Type = EnumResultType.error
                Res.Message = "DocumentoPrintPdf:: Erro " & String.Format("Documento {0}-{1}-{2}-{3} Não existe.", tpdoc, serie, numero, ano)
                ' The jump lands at the end of the Try, leaving Type as error, no file written and
                ' fichDestino unchanged.
                GoTo imprime_fim
            End If

            Dim mapapath As String
            Dim ficheiro As String
            Dim docpath As String


            mapapath = gl_Settings.DocOutPutPercurso
            ' The file name joins the key with hyphens, and a backslash is added to the folder
            ' only when it is missing. C:\Pdf and C:\Pdf\ therefore both give
            ' C:\Pdf\FT-A-12-<ano>.PDF.
            ficheiro = String.Format("{0}-{1}-{2}-{3}.PDF", tpdoc, serie, numero, ano)
            docpath = IIf(Right(mapapath, 1) = "\", mapapath, mapapath & "\")

            fichDestino = docpath & ficheiro

            ' An earlier file with the same name is deleted, so a failed run cannot leave an old
            ' PDF for DocumentoPdfGet to return.
            If System.IO.File.Exists(fichDestino) Then
                System.IO.File.Delete(fichDestino)
            End If

            ' Only the first matching header row is used.
            Dim registo As DataRow = dt.Rows(0)
            Dim hashsign As String = velvovoKernel2022S.HelpDb.NotNull(registo.Item("HASHSIGN"), "")

            ' Keeps the characters at positions 1, 11, 21 and 31 of HASHSIGN, followed by a space.
            ' Mid returns '' for positions past the end, so a 15-character hash yields two
            ' characters plus the space.
            hashsign = Mid(hashsign, 1, 1) & Mid(hashsign, 11, 1) & Mid(hashsign, 21, 1) & Mid(hashsign, 31, 1) & " "

            ' The user's earlier rows in the print table are removed first, so only the row
            ' inserted below remains for ApiUser.
            velvovoKernel2022S.HelpDb.ImpressaGenericDel("UTILIZ='" & gl_Settings.ApiUser & "' ")

            Dim chave As Integer = 1

            Dim dtImp As DataTable = velvovoKernel2022S.HelpDb.ImpressaGenericGet("", "CHAVE")
            If dtImp.Rows.Count > 0 Then

                Dim dr As DataRow = dtImp.Rows(dtImp.Rows.Count - 1)
                ' The new key is the CHAVE of the last row returned plus one, or 1 when the table
                ' is empty; a last CHAVE of 41 gives 42.
                chave = velvovoKernel2022S.HelpDb.NotNull(dr.Item("CHAVE"), 0) + 1

            End If

            ' The row ties key, user, type, year, series and number together, with 1 and the
            ' shortened hash as its last values.
            velvovoKernel2022S.HelpDb.ImpressaGenericInsert(chave, gl_Settings.ApiUser, tpdoc, ano, serie, numero, 1, hashsign)

            'Inicia os processos de imrpessao

            Dim impComm As velvovoKernel2022S.Crystal2013 = New velvovoKernel2022S.Crystal2013

            ' The report writes to a PDF file. It uses the model name and folder from the
            ' settings, with the model folder following the same trailing-backslash rule, and the
            ' database credentials from SbsHlpDb.
            impComm.Destino = velvovoKernel2022S.Crystal2013.EnumDestino.PDF
            impComm.MapaNome = gl_Settings.DocModelName
            impComm.MapaPercurso = IIf(Right(gl_Settings.DocModelPercurso, 1) = "\", gl_Settings.DocModelPercurso, gl_Settings.DocModelPercurso & "\")
            impComm.FicheiroDestino = fichDestino
            impComm.SqlBaseDados = SbsHlpDb.mDbDataBase
            impComm.SqlPassword = SbsHlpDb.mDbPassword
            impComm.SqlServidor = SbsHlpDb.mDbServer
            impComm.SqlUser = SbsHlpDb.mDbUserId

            ' Parameters are appended as rows to the table the report object exposes, then
            ' assigned back before the run: INF_ORDENA, INF_UTILIZADOR and INF_CERTIFICATE as
            ' text, INF_LIC as a number.
            Dim dtParam As DataTable = impComm.Parametros
            Dim drPAram As DataRow

            drPAram = dtParam.NewRow
            drPAram.Item("Parametro") = "INF_ORDENA"
            drPAram.Item("vTexto") = "-1"
            dtParam.Rows.Add(drPAram)

            drPAram = dtParam.NewRow
            drPAram.Item("Parametro") = "INF_UTILIZADOR"
            drPAram.Item("vTexto") = gl_Settings.ApiUser
            dtParam.Rows.Add(drPAram)

            drPAram = dtParam.NewRow
            drPAram.Item("Parametro") = "INF_LIC"
            drPAram.Item("vNumero") = -1
            dtParam.Rows.Add(drPAram)

            drPAram = dtParam.NewRow
            drPAram.Item("Parametro") = "INF_CERTIFICATE"
            drPAram.Item("vTexto") = " - Processado por programa certificado nº 2649/AT - Sage"
            dtParam.Rows.Add(drPAram)

            impComm.Parametros = dtParam
            ' The report run's type and message become the result; on success the PDF is at
            ' fichDestino.
            Dim imprRes As velvovoKernel2022S.Result = impComm.ExecutaMapa
            Res.Type = imprRes.Tipo
            Res.Message = imprRes.Mensagem
imprime_fim:

        Catch ex As Exception
            Res.Type = EnumResultType.error
            Res.Message = "Documentos::DocumentoPrintPdf Erro " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Transfere o Cabeçalho do documento de vendas comercial para o BDO API
    ''' </summary>
    ''' <param name="oDocApi"></param>
    ''' <param name="Doc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TranslateCabApiToCabContrato(ByRef oDocApi As Object, ByRef Doc As SbsDocumentoComercial) As SbsResult

        ' Copies the API header into Doc.DocHeader, both for DocumentoGet and for the read-back in
        ' DocumentoInsert. An exception, for example from a missing DocHeader, stops the copy
        ' part-way and is returned as error; fields copied before it are kept.
        Dim Res As New SbsResult

        gl_Log.WriteEntry("TranslateCabApiToCabContrato Inicio ", SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Try

            'Cabeçalho do documento de Vendas.
            With Doc
                .DocHeader.Ano = oDocApi.cab.Ano
                ' Anulado is True only when NumeroViasEmitidas is negative: -1 gives True, while 0
                ' or 3 give False.
                .DocHeader.Anulado = IIf(oDocApi.Cab.NumeroViasEmitidas >= 0, False, True)
                .DocHeader.Data = oDocApi.cab.Data
                .DocHeader.DescargaCodPostal = oDocApi.Cab.CodigoPostalDescarga
                .DocHeader.DescargaData = oDocApi.Cab.DataDescarga
                .DocHeader.DescargaLocalidade = oDocApi.Cab.LocalDescarga
                .DocHeader.DescargaMorada = oDocApi.cab.MoradaDescarga
                .DocHeader.DescargaPais = oDocApi.Cab.PaisDescarga
                .DocHeader.DescontoGlobal = oDocApi.Cab.DescontoCabValor
                .DocHeader.DescontoLinhas = oDocApi.Cab.DescontoLinhas
                ' The API's flags are numeric, with -1 meaning true; any other value, 1 included,
                ' becomes False.
                .DocHeader.IvaIncluido = IIf(oDocApi.cab.IVAIncluido = -1, True, False)
                .DocHeader.Liquidado = IIf(oDocApi.cab.Liquidado = -1, True, False)
                .DocHeader.Matricula = oDocApi.Cab.Matricula
                .DocHeader.Numero = oDocApi.cab.NossoNoDocumento
                .DocHeader.Observacoes = oDocApi.cab.Observacoes
                .DocHeader.Processo = oDocApi.cab.Processo
                .DocHeader.RegimeIva = oDocApi.cab.RegimeIva
                .DocHeader.Sector = oDocApi.cab.Sector

                .DocHeader.Serie = oDocApi.cab.Serie
                .DocHeader.Terceiro = oDocApi.cab.Terceiro
                .DocHeader.TipoDocumento = oDocApi.cab.TipoDocumento
                .DocHeader.TotalDocumento = oDocApi.Cab.TotalDocumento
                .DocHeader.TotalIVA = oDocApi.Cab.TotalIva
                .DocHeader.TotalMercadoria = oDocApi.Cab.TotalMercadoria
                .DocHeader.TotalOutros = oDocApi.Cab.TotalOutros
                .DocHeader.Convertido = IIf(oDocApi.Cab.Convertido = -1, True, False)
                .DocHeader.ModoExpedicao = oDocApi.cab.ModoExpedicao
                ' Names differ between the two sides: ModoDePagamento maps to ModoPagamento and
                ' OndeEntregarDoc to OndeEntregarMerc. TranslateCabContratoToCabApi maps them back
                ' the same way.
                .DocHeader.ModoPagamento = oDocApi.cab.ModoDePagamento
                .DocHeader.OndeEnviarDoc = oDocApi.cab.OndeEnviarDoc
                .DocHeader.OndeEntregarMerc = oDocApi.Cab.OndeEntregarDoc
                .DocHeader.OndeCobrar = oDocApi.Cab.OndeCobrar

                .DocHeader.CliNomeVd = oDocApi.Cab.NomeVd
                .DocHeader.CliLocalidadeVd = oDocApi.Cab.LocalidadeVd
                .DocHeader.CliMoradaVd = oDocApi.Cab.MoradaVd
                .DocHeader.CliMorada2Vd = oDocApi.Cab.MoradaVd2
                .DocHeader.CliCodPostalVd = oDocApi.Cab.CodigoPostalVd
                .DocHeader.CliNIF = oDocApi.Cab.NumeroContribuinte

            End With


        Catch ex As Exception
            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "TranslateCabApiToCabContrato Erro : " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(Res.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        gl_Log.WriteEntry("TranslateCabApiToCabContrato Fim " & DataClassToString(GetType(SbsDocumentoComercialCab), Doc.DocHeader), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))


        Return Res
    End Function

    ''' <summary>
    ''' Transfere as linhas referente à Escrita em API para a estrutura interna
    ''' </summary>
    ''' <param name="oDocApi"></param>
    ''' <param name="Doc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TranslateLinhasApiToLinhasContrato(ByRef oDocApi As Object, ByVal Doc As SbsDocumentoComercial) As SbsResult

        ' Appends one SbsDocumentoComercialLin per API line to Doc.DocLines without clearing it
        ' first. A failure part-way leaves the lines added so far in DocLines.
        Dim Res As New SbsResult
        Dim oLnSbs As SbsDocumentoComercialLin = Nothing

        Dim idx As Integer = 0
        Dim BaseValor As Double = 0
        Dim BaseQtd As Double = 0

        gl_Log.WriteEntry("TranslateLinhasApiToLinhasContrato Inicio ", SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))


        Try

            ' Count is read once; the loop then reads each API line by its index, from 1 to Count.
            Dim nTotalLinhas As Integer = oDocApi.Linhas.Count

            For idx = 1 To nTotalLinhas

                oLnSbs = New SbsDocumentoComercialLin
                With oLnSbs
                    .TipoLinha = oDocApi.Linhas(idx).TipoDeLinha
                    .Armazem = oDocApi.Linhas(idx).Armazem
                    .ArtigoDescricao = oDocApi.Linhas(idx).Descricao
                    .Artigo = oDocApi.Linhas(idx).Artigo
                    .Linha = oDocApi.Linhas(idx).NumeroDaLinha
                    .Quantidade = oDocApi.Linhas(idx).Quantidade
                    'Se foi definida uma origem par ir buscar Quantidade Original é porque cada linha representa um 
                    'documento original
                    If oLnSbs.Artigo <> "" Then
                        BaseQtd = oDocApi.Linhas(idx).Quantidade
                        BaseValor = oDocApi.Linhas(idx).QuantidadeOrigem
                    End If

                    .PrecoUnitario = oDocApi.Linhas(idx).PrecoUnitario
                    ' The net unit price spreads the line discount over the quantity: price 10,
                    ' quantity 4 and discount 8 give 10 − 8/4 = 8. A zero discount keeps the price
                    ' as it is.
                    .PrecoUnitarioComDesconto = IIf(oDocApi.Linhas(idx).ValorDescontoLinha = 0, _
                                                    oLnSbs.PrecoUnitario, _
                                                    oLnSbs.PrecoUnitario - (oDocApi.Linhas(idx).ValorDescontoLinha / oLnSbs.Quantidade))
                    .TaxaIva = oDocApi.Linhas(idx).TaxaIva
                    .TotalComDesconto = oDocApi.Linhas(idx).valor
                    ' TotalSemDesconto adds the discount back to the net value: valor 32 plus
                    ' discount 8 gives 40.
                    .TotalSemDesconto = oDocApi.Linhas(idx).valor + oDocApi.Linhas(idx).ValorDescontoLinha
                    .ValorDesconto = oDocApi.Linhas(idx).ValorDescontoLinha
                    .TaxaDesconto = oDocApi.Linhas(idx).TaxaDesconto
                    .ComposicaoDesconto = oDocApi.Linhas(idx).Desconto
                    .ValorIva = oDocApi.Linhas(idx).IvaLinhas

                    ' Every line read here is marked Gravada.
                    .Status = SbsDocumentoComercialLin.enumLineStatus.Gravada
                End With
                gl_Log.WriteEntry("TranslateLinhasApiToLinhasContrato linha " & DataClassToString(GetType(SbsDocumentoComercialLin), oLnSbs), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

                Doc.DocLines.Add(oLnSbs)
            Next
        Catch ex As Exception
            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "TranslateLinhasApiToLinhasContrato Erro : " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(Res.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try
        gl_Log.WriteEntry("TranslateLinhasApiToLinhasContrato Fim ", SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))


        Return Res
    End Function

    Private Function TranslateCabContratoEmStringToCabApi(ByRef oDocApi As Object, ByVal sHeader As String) As SbsResult
        ' Header fields by position after the split on Chr(254): 0 tipo, 1 série, 2 sector, 3
        ' customer code or NIF, 4 date. Fewer than five fields is an error and nothing is set;
        ' fields after the fifth are ignored.
        Dim Res As New SbsResult
        Dim oCliente As Object = Nothing
        Dim CabCtr() As String
        Dim pMoeda As String = String.Empty
        Dim pData As String = String.Empty

        Try

            CabCtr = sHeader.Split(Chr(254))
            If CabCtr.Length < 5 Then
                Res.Type = EnumResultType.error
                Res.Message = "Erro ao processar Cabeçalho : Numero de parametros inválido"
            Else

                ' An empty date field takes today's date.
                pData = IIf(CabCtr(4) <> "", String.Format(CabCtr(4), "dd-MM-yyyy"), Format(Now, "dd-MM-yyyy"))

                ' The date text is padded with spaces or cut so that it is exactly ten characters:
                ' a six-character value gets four trailing spaces, and a longer one keeps its
                ' first ten.
                oDocApi.cab.Data = Microsoft.VisualBasic.Left(pData & Space(10), 10)
                ' -1 is the API's true value, as TranslateCabApiToCabContrato reads it back.
                oDocApi.cab.IVAIncluido = -1

                ' Empty tipo, série or sector take DocEncTipoDoc, DocEncSerie or DocEncSector.
                ' Tipo and sector are upper-cased; série is kept as given.
                oDocApi.cab.TipoDocumento = IIf(CabCtr(0) <> "", CabCtr(0).ToUpper, gl_Settings.DocEncTipoDoc)
                oDocApi.cab.Serie = IIf(CabCtr(1) <> "", CabCtr(1), gl_Settings.DocEncSerie)
                oDocApi.cab.Sector = IIf(CabCtr(2) <> "", CabCtr(2).ToUpper, gl_Settings.DocEncSector)

                ' The customer must exist. When it does not, the error result from
                ' ClienteExiste is returned; Terceiro is not set and validar is not called.
                Res = ClienteExiste(CabCtr(3))
                If Res.Type = EnumResultType.success Then
                    ' Terceiro gets the code ClienteExiste returns, so a NIF given in field 3 is
                    ' stored as the matching customer's code.
                    oDocApi.cab.Terceiro = Res.Message
                    ' This variant clears ModoDePagamento before validar. The Velvano and
                    ' Lions variants take it from field 6.
                    oDocApi.cab.ModoDePagamento = ""
                    oDocApi.validar()
                End If


            End If


        Catch ex As Exception
            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "Erro ao processar Cabeçalho : " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
        End Try


        Return Res

    End Function
    Private Function TranslateCabContratoEmStringToCabApiVelvano(ByRef oDocApi As Object, ByVal sHeader As String) As SbsResult
        ' Needs at least twelve fields. Fields 0 to 4 are read as in
        ' TranslateCabContratoEmStringToCabApi, and 7 to 11 are the sale-to address and reference
        ' listed below. Unlike that variant, the date is not padded to ten characters.
        Dim Res As New SbsResult
        Dim oCliente As Object = Nothing
        Dim CabCtr() As String
        Dim pMoeda As String = String.Empty

        Try

            CabCtr = sHeader.Split(Chr(254))
            If CabCtr.Length < 12 Then
                Res.Type = EnumResultType.error
                Res.Message = "Erro ao processar Cabeçalho : Numero de parametros inválido"
            Else

                oDocApi.cab.Data = IIf(CabCtr(4) <> "", String.Format(CabCtr(4), "dd-MM-yyyy"), Format(Now, "dd-MM-yyyy"))
                oDocApi.cab.IVAIncluido = -1

                oDocApi.cab.TipoDocumento = IIf(CabCtr(0) <> "", CabCtr(0).ToUpper, gl_Settings.DocEncTipoDoc)
                oDocApi.cab.Serie = IIf(CabCtr(1) <> "", CabCtr(1), gl_Settings.DocEncSerie)
                oDocApi.cab.Sector = IIf(CabCtr(2) <> "", CabCtr(2).ToUpper, gl_Settings.DocEncSector)

                ' Shipping and payment modes are copied as given; an empty field sets them to ''
                ' rather than to a default.
                oDocApi.cab.ModoExpedicao = CabCtr(5)
                oDocApi.cab.ModoDePagamento = CabCtr(6)
                'CabCtr(7) = Codigo Postal
                'CabCtr(8) = Localidade
                'CabCtr(9) = Morada 
                'CabCtr(10) = Nome
                'CabCtr(11) = Nosso nº
                oDocApi.Cab.NomeVd = CabCtr(10)
                oDocApi.Cab.LocalidadeVd = CabCtr(8)
                oDocApi.Cab.MoradaVd = CabCtr(9)
                oDocApi.Cab.CodigoPostalVd = CabCtr(7)
                oDocApi.Cab.VossoNoDocumento = CabCtr(11)


                ' All other fields are already on oDocApi when ClienteExiste fails. The error
                ' result is returned and validar is not called.
                Res = ClienteExiste(CabCtr(3))
                If Res.Type = EnumResultType.success Then
                    oDocApi.cab.Terceiro = Res.Message
                    oDocApi.validar()
                End If


            End If


        Catch ex As Exception
            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "Erro ao processar Cabeçalho : " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
        End Try


        Return Res

    End Function

    ''' <summary>
    ''' Same field layout as the Velvano variant, but prices are sent without VAT (IVAIncluido
    ''' 0).
    ''' </summary>
    Private Function TranslateCabContratoEmStringToCabApiLions(ByRef oDocApi As Object, ByVal sHeader As String) As SbsResult
        Dim Res As New SbsResult
        Dim oCliente As Object = Nothing
        Dim CabCtr() As String
        Dim pMoeda As String = String.Empty

        Try

            CabCtr = sHeader.Split(Chr(254))
            If CabCtr.Length < 12 Then
                Res.Type = EnumResultType.error
                Res.Message = "Erro ao processar Cabeçalho : Numero de parametros inválido"
            Else

                oDocApi.cab.Data = IIf(CabCtr(4) <> "", String.Format(CabCtr(4), "dd-MM-yyyy"), Format(Now, "dd-MM-yyyy"))
                oDocApi.cab.IVAIncluido = 0

                oDocApi.cab.TipoDocumento = IIf(CabCtr(0) <> "", CabCtr(0).ToUpper, gl_Settings.DocEncTipoDoc)
                oDocApi.cab.Serie = IIf(CabCtr(1) <> "", CabCtr(1), gl_Settings.DocEncSerie)
                oDocApi.cab.Sector = IIf(CabCtr(2) <> "", CabCtr(2).ToUpper, gl_Settings.DocEncSector)

                oDocApi.cab.ModoExpedicao = CabCtr(5)
                oDocApi.cab.ModoDePagamento = CabCtr(6)
                'CabCtr(7) = Codigo Postal
                'CabCtr(8) = Localidade
                'CabCtr(9) = Morada 
                'CabCtr(10) = Nome
                'CabCtr(11) = Nosso nº
                oDocApi.Cab.NomeVd = CabCtr(10)
                oDocApi.Cab.LocalidadeVd = CabCtr(8)
                oDocApi.Cab.MoradaVd = CabCtr(9)
                oDocApi.Cab.CodigoPostalVd = CabCtr(7)
                oDocApi.Cab.VossoNoDocumento = CabCtr(11)


                Res = ClienteExiste(CabCtr(3))
                If Res.Type = EnumResultType.success Then
                    oDocApi.cab.Terceiro = Res.Message
                    oDocApi.validar()
                End If


            End If


        Catch ex As Exception
            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "Erro ao processar Cabeçalho : " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
        End Try


        Return Res

    End Function
    Private Function CopyFromLinhasContratoEmStringToLinhasApi(ByVal oApi As SbsApi, ByRef oDocApi As Object, ByVal sLinhas As String) As SbsResult
        ' Turns the Linhas string into API lines. The fields of each line are 0 artigo, 1 armazém,
        ' 2 descrição, 3 preço, 4 taxa de desconto and 5 quantidade; seven fields are required,
        ' but field 6 is not read. Empty segments, such as the one after a trailing Chr(255), are
        ' skipped. Each line is sent as type 1.
        Dim Res As New SbsResult
        Dim oLinhaApi As Object = Nothing
        Dim oLinCtr As String()
        Dim newIdx As Integer
        Dim pMoeda As String = String.Empty

        Try
            Dim arrLinhas As String() = sLinhas.Split(Chr(255))

            For iCtrLinha As Integer = 0 To arrLinhas.Length - 1
                If arrLinhas(iCtrLinha).Length > 0 Then

                    oLinCtr = arrLinhas(iCtrLinha).Split(Chr(254))


                    ' A short line sets error, but the loop goes on adding later lines. The
                    ' result stays error, so the caller stops before finalizing.
                    If oLinCtr.Length < 7 Then
                        ' The check is per line, so a short line anywhere in the string makes the
                        ' whole result an error.
                        Res.Type = EnumResultType.error
                        Res.Message = "Erro ao processar Linhas : Número de parâmetros inválido"
                    Else

                        'Alocar Objecto da API e Copia a informação
                        oLinhaApi = oApi.DocComercialLinhaAlocar()
                        ' A Nothing from DocComercialLinhaAlocar skips the line silently and
                        ' leaves the result unchanged.
                        If IsNothing(oLinhaApi) = False Then
                            oLinhaApi.TipoDeLinha = 1
                            oLinhaApi.Artigo = oLinCtr(0)

                            ' Armazém defaults to DocEncArmazem and is upper-cased when given.
                            oLinhaApi.Armazem = IIf(oLinCtr(1) <> "", oLinCtr(1).ToUpper, gl_Settings.DocEncArmazem)
                            ' Suggestions are applied after the article and warehouse are set. The
                            ' description, price, discount and quantity assigned afterward replace
                            ' what was suggested.
                            oDocApi.SugereValoresLin(oLinhaApi, True, True, True, False, True, False, True)

                            '' Description do artigo
                            If oLinCtr(2).Length > 0 Then
                                oLinhaApi.Descricao = oLinCtr(2)
                            End If


                            ' Preços
                            If oLinCtr(0) <> "" Then
                                oLinhaApi.PrecoUnitario = ToDouble(oLinCtr(3))
                                oLinhaApi.TaxaDesconto = ToDouble(oLinCtr(4))
                                oLinhaApi.Quantidade = ToDouble(oLinCtr(5))
                                ' The original quantity is set equal to the quantity.
                                oLinhaApi.QuantidadeOrigem = ToDouble(oLinCtr(5))
                            End If
                            newIdx = oDocApi.AdicionaLinha(oLinhaApi)
                            ' Each line object is released once added. When an exception
                            ' interrupts, the catch releases the one being built.
                            oApi.GenericReleaseApiObject(oLinhaApi)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            oApi.GenericReleaseApiObject(oLinhaApi)
            Res.Erro = ex.HResult
            Res.Type = EnumResultType.error
            Res.Message = "Erro ao processar Linhas : " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
        End Try

        Return Res

    End Function


    Private Function TranslateCabContratoToCabApi(ByVal oApi As SbsApi, ByVal Doc As SbsDocumentoComercial, ByRef oDocApi As Object) As SbsResult

        ' Copies Doc.DocHeader onto the API header for DocumentoInsert, filling defaults from the
        ' settings and from the document type's third party. Doc.DocHeader itself changes: Data is
        ' normalized, a Nothing RegimeIva becomes '', and empty unload address fields are filled
        ' in. The caller sees these values after the call.
        Dim Res As New SbsResult

        gl_Log.WriteEntry("TranslateCabContratoToCabApi Inicio " & DataClassToString(GetType(SbsDocumentoComercialCab), Doc.DocHeader), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Try
            ' Formatting as yyyy-MM-dd and converting back drops any time of day, leaving the date
            ' at midnight.
            Dim sDatEmiss As String = Doc.DocHeader.Data.ToString("yyyy-MM-dd")
            'convertido para o tipo de dadod apropriado
            Doc.DocHeader.Data = CDate(sDatEmiss)
            'se for menor q 1900 Fica na RF_DatEmis nowDay
            If Doc.DocHeader.Data < CDate("01-01-1900") Then
                ' Dates before 1900, including an unset Date, are replaced by today.
                Doc.DocHeader.Data = Format(Now, "dd-MM-yyyy")
            End If

            ' The API receives the date as dd-MM-yyyy text.
            sDatEmiss = Doc.DocHeader.Data.ToString("dd-MM-yyyy")
            gl_Log.WriteEntry("TranslateCabContratoToCabApi Data " & sDatEmiss, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))


            'Cabeçalho do Documento de Vendas
            oDocApi.cab.Data = sDatEmiss
            ' The header discount is sent as DescontoCabecalho, while TranslateCabApiToCabContrato
            ' reads DescontoCabValor back into DescontoGlobal.
            oDocApi.Cab.DescontoCabecalho = Doc.DocHeader.DescontoGlobal

            ' IVAIncluido = True  significa Incluido estão no Total do documento
            ' IVAIncluido = False significa começam no resultado das linhas 

            oDocApi.cab.IVAIncluido = IIf(Doc.DocHeader.IvaIncluido = True, -1, 0)
            oDocApi.cab.Observacoes = Doc.DocHeader.Observacoes
            oDocApi.cab.Processo = Doc.DocHeader.Processo

            Doc.DocHeader.RegimeIva = IIf(IsNothing(Doc.DocHeader.RegimeIva), "", Doc.DocHeader.RegimeIva)
            ' An empty RegimeIva takes ParAplRegIvaNacional from the API; empty Sector, Serie and
            ' TipoDocumento take the settings' defaults.
            oDocApi.cab.RegimeIva = IIf(Doc.DocHeader.RegimeIva = "", oApi.ParAplRegIvaNacional, Doc.DocHeader.RegimeIva)
            oDocApi.cab.Sector = IIf(Doc.DocHeader.Sector = "", gl_Settings.DocEncSector, Doc.DocHeader.Sector)

            oDocApi.cab.Serie = IIf(Doc.DocHeader.Serie = "", gl_Settings.DocEncSerie, Doc.DocHeader.Serie)

            oDocApi.cab.Terceiro = Doc.DocHeader.Terceiro
            oDocApi.cab.TipoDocumento = IIf(Doc.DocHeader.TipoDocumento = "", gl_Settings.DocEncTipoDoc, Doc.DocHeader.TipoDocumento)

            ' A Nothing TipoPreco is sent as tpDefault.
            If (IsNothing(Doc.DocHeader.TipoPreco)) Then
                oDocApi.cab.TipoPreco = SbsApi.NextTiposPrecos.tpDefault
            Else
                oDocApi.cab.TipoPreco = Doc.DocHeader.TipoPreco
            End If


            'Prenche os dados do cabeçalho com informação inferida pelos atributos do Terceiro

            Dim dtTipos As DataTable = Nothing
            ' The document type's Entidade column decides where the address defaults come from: 1
            ' reads the supplier, 2 the customer, and 3 or any other value reads neither. Entidade
            ' text that is not an integer counts as 0.
            dtTipos = SbsHlpDb.TiposDocumentosGenericQuery("CODIGO='" & _
                                                           Replace(IIf(Doc.DocHeader.TipoDocumento = "", gl_Settings.DocEncTipoDoc, Doc.DocHeader.TipoDocumento), "'", "''") & _
                                                           "'", "")
            If dtTipos.Rows.Count > 0 Then

                Dim drTipo As DataRow = dtTipos.Rows(0)
                Dim bEntidade As Integer = 0
                Integer.TryParse(drTipo.Item("Entidade").ToString, bEntidade)

                Select Case bEntidade
                    Case 1
                        ' The third party is looked up by exact code, with quotes doubled. Its
                        ' address fields fall back to '' when null.
                        Dim dtForn As DataTable = SbsHlpDb.FornecedoresGenericQuery("C.[CODIGO]='" & Replace(Doc.DocHeader.Terceiro, "'", "''") & "'", "", 0, SbsHlpDb.Atributos.WebAtributos)
                        If dtForn.Rows.Count > 0 Then
                            Dim drForn As DataRow = dtForn.Rows(0)
                            Dim oForn As New SbsCliente
                            oForn.Morada = SbsHlpDb.NotNull(drForn.Item("MORADA"), "")
                            oForn.Localidade = SbsHlpDb.NotNull(drForn.Item("LOCAL"), "")
                            oForn.CodigoPostal = SbsHlpDb.NotNull(drForn.Item("CDPOSTAL"), "")
                            oForn.Pais = SbsHlpDb.NotNull(drForn.Item("PAIS"), "")
                            ' Only empty unload fields are filled; values given by the caller are
                            ' kept.
                            Doc.DocHeader.DescargaCodPostal = IIf(Doc.DocHeader.DescargaCodPostal = "", oForn.CodigoPostal, Doc.DocHeader.DescargaCodPostal)
                            Doc.DocHeader.DescargaMorada = IIf(Doc.DocHeader.DescargaMorada = "", oForn.Morada, Doc.DocHeader.DescargaMorada)
                            Doc.DocHeader.DescargaLocalidade = IIf(Doc.DocHeader.DescargaLocalidade = "", oForn.Localidade, Doc.DocHeader.DescargaLocalidade)
                            Doc.DocHeader.DescargaPais = IIf(Doc.DocHeader.DescargaPais = "", oForn.Pais, Doc.DocHeader.DescargaPais)
                        Else
                            ' A missing third party sets error, but the method goes on and
                            ' validar still runs. The error is what gets returned.
                            Res.Type = EnumResultType.error
                            Res.Message = "FornecedorGet Erro:: Fornecedor <" & Doc.DocHeader.Terceiro & "> não existe."
                        End If

                    Case 2
                        Dim dtCli As DataTable = SbsHlpDb.ClientesGenericQuery("C.[CODIGO]='" & Replace(Doc.DocHeader.Terceiro, "'", "''") & "'", "", 0, SbsHlpDb.Atributos.WebAtributos)
                        If dtCli.Rows.Count > 0 Then
                            Dim drCli As DataRow = dtCli.Rows(0)
                            Dim oCli As New SbsCliente
                            oCli.Morada = SbsHlpDb.NotNull(drCli.Item("MORADA"), "")
                            oCli.Localidade = SbsHlpDb.NotNull(drCli.Item("LOCAL"), "")
                            oCli.CodigoPostal = SbsHlpDb.NotNull(drCli.Item("CDPOSTAL"), "")
                            oCli.Pais = SbsHlpDb.NotNull(drCli.Item("PAIS"), "")
                            Doc.DocHeader.DescargaCodPostal = IIf(Doc.DocHeader.DescargaCodPostal = "", oCli.CodigoPostal, Doc.DocHeader.DescargaCodPostal)
                            Doc.DocHeader.DescargaMorada = IIf(Doc.DocHeader.DescargaMorada = "", oCli.Morada, Doc.DocHeader.DescargaMorada)
                            Doc.DocHeader.DescargaLocalidade = IIf(Doc.DocHeader.DescargaLocalidade = "", oCli.Localidade, Doc.DocHeader.DescargaLocalidade)
                            Doc.DocHeader.DescargaPais = IIf(Doc.DocHeader.DescargaPais = "", oCli.Pais, Doc.DocHeader.DescargaPais)
                        Else
                            Res.Type = EnumResultType.error
                            Res.Message = "ClienteGet Erro:: Cliente <" & Doc.DocHeader.Terceiro & "> não existe."
                        End If

                        ' The sale-to name, address and NIF are copied only for customer
                        ' documents, whether or not the customer was found.
                        oDocApi.Cab.NomeVd = Doc.DocHeader.CliNomeVd
                        oDocApi.Cab.LocalidadeVd = Doc.DocHeader.CliLocalidadeVd
                        oDocApi.Cab.MoradaVd = Doc.DocHeader.CliMoradaVd
                        oDocApi.Cab.MoradaVd2 = Doc.DocHeader.CliMorada2Vd
                        oDocApi.Cab.CodigoPostalVd = Doc.DocHeader.CliCodPostalVd
                        oDocApi.Cab.NumeroContribuinte = Doc.DocHeader.CliNIF

                    Case 3

                End Select

                ' These header fields are written only when the document type exists; otherwise
                ' oDocApi keeps its own values for them.
                oDocApi.Cab.CodigoPostalDescarga = Doc.DocHeader.DescargaCodPostal
                oDocApi.Cab.MoradaDescarga = Doc.DocHeader.DescargaMorada
                oDocApi.Cab.LocalDescarga = Doc.DocHeader.DescargaLocalidade
                oDocApi.Cab.PaisDescarga = Doc.DocHeader.DescargaPais

                oDocApi.cab.ModoExpedicao = Doc.DocHeader.ModoExpedicao
                oDocApi.cab.ModoDePagamento = Doc.DocHeader.ModoPagamento

                oDocApi.cab.OndeEnviarDoc = Doc.DocHeader.OndeEnviarDoc
                oDocApi.Cab.OndeEntregarDoc = Doc.DocHeader.OndeEntregarMerc
                oDocApi.Cab.OndeCobrar = Doc.DocHeader.OndeCobrar

            Else
                'Não deu para obter o tipo de documentos 

            End If


            ' validar runs even after a third-party error set above. That error is still what is
            ' returned, unless validar throws.
            oDocApi.validar()

        Catch ex As Exception
            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "TranslateCabContratoToCabApi Erro : " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(Res.Message, SbsLogger.LogEntryType.EntryError, True)

        End Try

        gl_Log.WriteEntry("TranslateCabContratoToCabApi Fim " & DataClassToString(GetType(SbsResult), Res), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))


        Return Res


    End Function


    ''' <summary>
    ''' Sends Doc.DocLotes to the API. When DocLotes is Nothing, nothing is sent and the result
    ''' is success.
    ''' </summary>
    Private Function TranslateLotesContratoToLotesApi(ByVal oApi As SbsApi, ByVal Doc As SbsDocumentoComercial, ByRef oDocApi As Object) As SbsResult

        Dim Res As New SbsResult
        Dim oLinhaApi As Object
        Dim newIdx As Integer
        Dim pDataEntrada As String = String.Empty
        Dim pFornecedor As String = String.Empty
        Dim pDataValidade As String = String.Empty

        gl_Log.WriteEntry("TranslateLotesContratoToLotesApi Inicio " & DataClassToString(GetType(SbsDocumentoComercialCab), Doc.DocHeader), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Try


            If Not IsNothing(Doc.DocLotes) Then
                gl_Log.WriteEntry("TranslateLotesContratoToLotesApi Nº de Lotes " & Doc.DocLotes.Count.ToString, SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

                For Each oLinha As SbsDocumentoComercialLoteLin In Doc.DocLotes

                    ' Each lot gets its own API object, which is released right after
                    ' AdicionaLote.
                    oLinhaApi = oApi.DocComercialLinhaLotesAlocar

                    If IsNothing(oLinhaApi) = False Then
                        'Campos do lote
                        oLinhaApi.campos.CodigoLote = oLinha.CodigoLote
                        oLinhaApi.campos.Artigo = oLinha.Artigo
                        ' VossoLote defaults to the lot's own code, and Armazem to DocEncArmazem.
                        oLinhaApi.campos.VossoLote = IIf(IsNothing(oLinha.VossoLote), oLinha.CodigoLote, oLinha.VossoLote)
                        oLinhaApi.campos.Armazem = IIf(IsNothing(oLinha.Armazem), gl_Settings.DocEncArmazem, oLinha.Armazem)
                        pDataEntrada = IIf(IsNothing(oLinha.DataEntrada), "", oLinha.DataEntrada)
                        pDataValidade = IIf(IsNothing(oLinha.DataValidade), "", oLinha.DataValidade)
                        pFornecedor = IIf(IsNothing(oLinha.Fornecedor), "", oLinha.Fornecedor)

                        If pDataEntrada <> "" Then oLinhaApi.campos.DataEntrada = pDataEntrada
                        If pFornecedor <> "" Then oLinhaApi.campos.Fornecedor = pFornecedor
                        ' DataValidade is read as eight characters in year-month-day order and
                        ' sent in day-month-year order, so YYYYMMDD becomes DD-MM-YYYY.
                        ' DataEntrada and Fornecedor are sent as given, and only when not empty.
                        If pDataValidade <> "" Then oLinhaApi.campos.DataValidade = Mid(pDataValidade, 7, 2) & "-" & Mid(pDataValidade, 5, 2) & "-" & Left(pDataValidade, 4)

                        ' Quantidaddes
                        oLinhaApi.QuantidadeMovimentada = oLinha.Quantidade
                        ' The lot is tied to the document line with this number; DocumentoInsert
                        ' sends the lines before calling this method.
                        oLinhaApi.NumeroLinhaDocComercial = oLinha.LinhaComercial

                        'Adiciona Linha à Lista de Linhas da Venda
                        newIdx = oDocApi.AdicionaLote(oLinhaApi)

                        'Liberta Objecto de Linha
                        oApi.GenericReleaseApiObject(oLinhaApi)

                    End If
                Next
            End If

        Catch ex As Exception
            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "TranslateLotesContratoToLotesApi Erro : " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(Res.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        gl_Log.WriteEntry("TranslateLotesContratoToLotesApi Fim " & DataClassToString(GetType(SbsResult), Res), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))


        Return Res

    End Function

    Private Function TranslateLinhasContratoToLinhasApi(ByVal oApi As SbsApi, ByVal Doc As SbsDocumentoComercial, ByRef oDocApi As Object) As SbsResult

        ' Sends each Doc.DocLines entry to oDocApi in list order. A failure ends the loop, and the
        ' lines already added stay in oDocApi.
        Dim Res As New SbsResult
        Dim oLinhaApi As Object = Nothing
        Dim newIdx As Integer
        Dim pDataEntrada As String = String.Empty
        Dim pFornecedor As String = String.Empty

        gl_Log.WriteEntry("TranslateLinhasContratoToLinhasApi Inicio " & DataClassToString(GetType(SbsResult), Res), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Try


            For Each oLinha As SbsDocumentoComercialLin In Doc.DocLines

                ' An empty warehouse is set on the caller's Doc line itself, so the change is
                ' still there after the call.
                If oLinha.Armazem = "" Then
                    oLinha.Armazem = gl_Settings.DocEncArmazem
                End If
                gl_Log.WriteEntry("TranslateLinhasContratoToLinhasApi Linha " & DataClassToString(GetType(SbsDocumentoComercialLin), oLinha), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

                oLinhaApi = oApi.DocComercialLinhaAlocar

                If IsNothing(oLinhaApi) = False Then

                    oLinhaApi.TipoDeLinha = oLinha.TipoLinha

                    ' Nothing becomes '', so the PORTES check and the reserva condition below can
                    ' compare it.
                    If IsNothing(oLinha.Artigo) Then
                        oLinha.Artigo = ""
                    End If

                    ' Artigo e Descrição
                    If oLinha.Artigo.ToUpper.Trim = "PORTES" Then
                        ' The article PORTES, in any letter case and with surrounding spaces, is
                        ' replaced by DefaultArtPortes and sent as line type 2, whatever TipoLinha
                        ' said.
                        oLinhaApi.Artigo = gl_Settings.DefaultArtPortes
                        oLinhaApi.TipoDeLinha = 2
                    Else
                        oLinhaApi.Artigo = oLinha.Artigo
                    End If


                    oLinhaApi.Armazem = oLinha.Armazem
                    ' As in the string-based parser, suggestions come after the article and
                    ' warehouse, and the values set below replace them.
                    oDocApi.SugereValoresLin(oLinhaApi, True, True, True, False, True, False, True)

                    ' Description do artigo
                    If IsNothing(oLinha.ArtigoDescricao) Then
                    Else
                        oLinhaApi.Descricao = oLinha.ArtigoDescricao
                    End If

                    ' Preços
                    If IsNothing(oLinha.PrecoUnitario) Then
                    Else
                        ' A price of -1 keeps the price SugereValoresLin suggested.
                        If oLinha.PrecoUnitario <> -1 Then
                            oLinhaApi.PrecoUnitario = oLinha.PrecoUnitario
                        End If
                    End If

                    'Correcção de 70 para 70+0+0
                    If IsNothing(oLinha.ComposicaoDesconto) Then
                        ' Without a composition the given rate is sent. With one, both the text
                        ' and its single equivalent rate are sent: 10+5 on price 100 gives 14.5.
                        oLinhaApi.TaxaDesconto = oLinha.TaxaDesconto
                    Else
                        oLinhaApi.Desconto = oLinha.ComposicaoDesconto
                        oLinhaApi.TaxaDesconto = Me.DescontoCompostoToDesconto(oLinha.ComposicaoDesconto, oLinha.PrecoUnitario)
                    End If

                    ' Quantidaddes
                    oLinhaApi.Quantidade = oLinha.Quantidade
                    oLinhaApi.QuantidadeOrigem = oLinha.Quantidade

                    ' The condition reads the API line's type, so PORTES lines, sent as type 2,
                    ' never get a reserva.
                    If oLinhaApi.TipoDeLinha = 1 And oLinha.Artigo <> "" Then
                        oLinhaApi.reserva = oLinha.Quantidade
                    End If

                    'Documento Original
                    oLinhaApi.OrAno = oLinha.DocOriginalAno
                    oLinhaApi.OrDoc = oLinha.DocOriginalTipo
                    oLinhaApi.OrSerie = oLinha.DocOriginalSerie
                    oLinhaApi.OrNum = oLinha.DocOriginalNumero
                    oLinhaApi.LinhaOriginal = oLinha.DocOriginalLinha

                    'Adiciona Linha à Lista de Linhas da Venda
                    newIdx = oDocApi.AdicionaLinha(oLinhaApi)

                    'Liberta Objecto de Linha
                    oApi.GenericReleaseApiObject(oLinhaApi)

                End If
            Next

        Catch ex As Exception
            oApi.GenericReleaseApiObject(oLinhaApi)
            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "TranslateLinhasContratoToLinhasApi Erro : " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & "Inner : " & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(Res.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        gl_Log.WriteEntry("TranslateLinhasContratoToLinhasApi Fim " & DataClassToString(GetType(SbsResult), Res), SbsLogger.LogEntryType.EntryInformation, (gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug))

        Return Res
    End Function

    ''' <summary>
    ''' Turns text into a Double after replacing '.' with ','. The result is then parsed by the
    ''' current culture's rules, so 12.5 gives 12.5 where the decimal separator is a comma. Empty,
    ''' Nothing or unparsable text returns 0.
    ''' </summary>
    Private Function ToDouble(sVal As String) As Double
        Dim dRes As Double = 0
        Dim cTmp As String = String.Empty

        Try
            If sVal.Length > 0 Then
                cTmp = sVal.Replace(".", ",")
                dRes = Convert.ToDouble(cTmp)
            End If
        Catch ex As Exception
        End Try
        Return dRes

    End Function

    ''' <summary>
    ''' Looks up the customer by CODIGO first, then by NCONTRIB. An empty value or no match
    ''' returns error; a match returns success with the customer's code in Message.
    ''' </summary>
    Private Function ClienteExiste(ByVal CodOuNif As String) As SbsResult
        Dim Res As New SbsResult
        Dim DtTmpCab As DataTable = Nothing     'Bufferes BDE para preencher


        Try
            'Verifica se não existe um cliente com o nome fornecido
            If CodOuNif = "" Then
                Res.Type = EnumResultType.error
                Res.Message = "Cliente é Obrigatório."
            Else
                'Procura Pelo codigo 
                DtTmpCab = SbsHlpDb.ClientesGenericQueryLight("C.[CODIGO]='" & Replace(CodOuNif, "'", "''") & "' ", "")
                ' A match on code returns the input unchanged as the code.
                If DtTmpCab.Rows.Count > 0 Then
                    'Cliente já existe. Devolve o codigo.
                    Res.Message = CodOuNif

                Else

                    ' The value is tried as a NIF only when no code matches. If several customers
                    ' share it, the first row's CODIGO is used.
                    DtTmpCab = SbsHlpDb.ClientesGenericQueryLight("C.[NCONTRIB]='" & Replace(CodOuNif, "'", "''") & "' ", "")
                    If DtTmpCab.Rows.Count > 0 Then
                        'Cliente já existe. Devolve o codigo.
                        Res.Message = DtTmpCab.Rows(0)("CODIGO")
                    Else
                        Res.Type = EnumResultType.error
                        Res.Message = "Cliente não existe"
                    End If

                End If
            End If

        Catch ex As Exception

            Res.Type = EnumResultType.error
            Res.Erro = ex.HResult
            Res.Message = "ClienteExiste Erro:: CodOuNif " & CodOuNif & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then
                Res.Message = Res.Message & vbCrLf & ex.InnerException.Message
            End If

        Finally
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Converte Descontos compostos no desconto para API
    ''' </summary>
    ''' <param name="sComposicao"></param>
    ''' <param name="dPrUnit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 24-09-2019   Verificar problems com descontos ao arrastar preços/taxas/Desconto
    ''' </history>
    Private Function DescontoCompostoToDesconto(ByVal sComposicao As String, ByVal dPrUnit As Double) As Double
        ' Applies up to three percentages separated by '+', one after another, and returns the
        ' single rate with the same effect. For example, 10+5 on price 100 gives 100 → 90 → 85.5,
        ' so 100 − 85.5 = 14.5. Parts after the third are ignored and empty parts are skipped.
        ' Empty text, a zero price or a part that is not a number gives 0.
        Dim dRes As Double = 0
        Dim oLst() As String
        Dim dPercent As Double = 0
        Dim dValor2 As Double = 0
        Dim dValor1 As Double = 0

        If sComposicao.Length = 0 Then Return dRes
        If dPrUnit = 0 Then Return dRes

        Try
            oLst = sComposicao.Split("+")
            dValor1 = dPrUnit
            'desconto 1
            If oLst.Length >= 1 Then
                If oLst(0).Length > 0 Then
                    dPercent = Convert.ToSingle(oLst(0)) / 100
                    dValor1 = dPrUnit - ((dPrUnit * dPercent))
                End If
            End If
            'Desconto 2
            If oLst.Length >= 2 Then
                If oLst(1).Length > 0 Then
                    dPercent = Convert.ToSingle(oLst(1)) / 100
                    dValor1 = dValor1 - ((dValor1 * dPercent))
                End If
            End If
            'Desconto 3
            If oLst.Length >= 3 Then
                If oLst(2).Length > 0 Then
                    dPercent = Convert.ToSingle(oLst(2)) / 100
                    dValor1 = dValor1 - ((dValor1 * dPercent))
                End If
            End If
            ' The price only scales each step, so the result is the same for any non-zero price,
            ' apart from rounding.
            dValor2 = dValor1 * 100 / dPrUnit


            dRes = 100 - dValor2


        Catch ex As Exception

        End Try

        Return dRes

    End Function


    ''' <summary>
    ''' Devolve o conteudo de um Ficheiro em base64
    ''' </summary>
    ''' <param name="srcFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EncodeFile(ByVal srcFile As String) As String

        ' Reads the whole file into one buffer sized from its length and returns it as base64. Any
        ' error, such as a missing file or a length too large for CInt, returns ''.
        Dim chunkBytes() As Byte

        Dim img As String = ""

        Try
            Dim sreader As New IO.FileStream(srcFile, IO.FileMode.Open)

            ReDim chunkBytes(CInt(sreader.Length) - 1)

            sreader.Read(chunkBytes, 0, sreader.Length)
            sreader.Close()
            img = Convert.ToBase64String(chunkBytes)
        Catch ex As Exception

        End Try
        Return img
    End Function

    ''' <summary>
    ''' Descodifica uma BASE64 para um ficheiro
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="destFile"></param>
    ''' <remarks></remarks>
    Public Sub DecodeFile(ByVal img As String, ByVal destFile As String)
        ' Decoding happens before the delete, so invalid base64 throws and leaves an existing
        ' destFile untouched. Any error is rethrown to the caller.
        Try
            Dim chunkBytes() As Byte

            chunkBytes = Convert.FromBase64String(img)

            If System.IO.File.Exists(destFile) Then
                System.IO.File.Delete(destFile)
            End If
            ' FileMode.Create writes a new file; the delete above has already removed any earlier
            ' one.
            Dim swWriter As New IO.FileStream(destFile, IO.FileMode.Create)

            swWriter.Write(chunkBytes, 0, chunkBytes.Length)

            swWriter.Close()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Sub LogDocumento(ByVal EmDebug As Boolean, ByVal prefixo As String, ByRef Doc As SbsDocumentoComercial)

        ' Writes the header, the line count and one entry per line, and only when EmDebug is True;
        ' in that case Doc must not be Nothing.
        If EmDebug = True Then

            gl_Log.WriteEntry(prefixo & " HDR " & DataClassToString(GetType(SbsDocumentoComercialCab), Doc.DocHeader), SbsLogger.LogEntryType.EntryInformation, True)

            gl_Log.WriteEntry(prefixo & " LINHAS TOTAL " & Doc.DocLines.Count.ToString, SbsLogger.LogEntryType.EntryInformation, True)
            For Each oLinhaSCI As SbsDocumentoComercialLin In Doc.DocLines
                gl_Log.WriteEntry(prefixo & " LINHA " & DataClassToString(GetType(SbsDocumentoComercialLin), oLinhaSCI), SbsLogger.LogEntryType.EntryInformation, True)
            Next

        End If

    End Sub
#End Region

#End Region

End Class
