' Wraps a late-bound COM business-management API. Inicializar opens a session with one or two sets
' of credentials, the Cliente and DocComercial methods read and save records through COM objects,
' and Terminar or Dispose ends the session and releases those objects. Every COM object here is
' built by GenericCreateApiObject, which turns a generic name into a ProgID for the library that
' VersaoGestaoEmpresarial selects, and retries the creation. Most methods reset and then fill the
' shared mResult, which Estado returns, while the methods that save or delete also return their
' own SbsResult. The Semaforo methods lock a file so that concurrent initialisations take turns;
' the two-argument constructor or Inicializar must set that file's path first.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml.Linq
Imports lorreTia

Public Class SbsApi
    Implements IDisposable

#Region "Constantes"
    Private Const cSageAPINameV1 As String = "SageApiNextPlus"
    ''' <summary>
    ''' Library name prefixes, one per version. GenericCreateApiObject picks one of them from
    ''' mVersao and puts it before the type name to form the ProgID.
    ''' </summary>
    Private Const cSageAPINameV2 As String = "SAGENGCOAPI"
    Private Const cSageAPINameV2016 As String = "SAGEBGCOAPI10"
    Private Const cSageAPINameV100C As String = "SAGE1GCOAPI10"
    Private Const cSageAPINameV100C2022 As String = "SAGE1GCOAPI30"
    Private Const cSageAPINameV100C2022S As String = "SAGE1GCOAPI40"
    ''' <summary>
    ''' Name of the lock file that the Semaforo methods create and lock inside the log folder.
    ''' </summary>
    Private Const cFileName As String = "velvovoTransito.VELVOVO"
#End Region

#Region "Enum's"

    ''' <summary>
    ''' Selects which COM library GenericCreateApiObject instantiates and which diagnostic XML file
    ''' LoadNextErrorFromDiagnostico reads.
    ''' </summary>
    Public Enum VersoesGestaoEmpresarial
        GE_Next
        GE_BUSINESS
        GE_CEM
        GE_CEM2022
        GE_CEM2022_40
    End Enum

    Public Enum NextTiposPrecos
        tpDefault
        tpUltimaEntrada
        tpCustoMedioFixo
        tpStandard
        tpManual
        tpFichaComposicao
        tpCustoMedioFlutuante
    End Enum

    Public Enum NextTiposLinha
        Movimento = 1
        Despesa = 2
        Abatimento = 3
        Informativo = 4
    End Enum

    Public Enum NextOrigemDocumento
        NaoIndicado = 0
        NaoAplicavel = 1
        Finalizado = 2
        Preparacao = 3
    End Enum
#End Region

#Region "Variaveis Privadas"

    ''' <summary>
    ''' Full path of the semaphore lock file. It stays empty after the parameterless constructor
    ''' until Inicializar sets it.
    ''' </summary>
    Private mFileName As String = ""

    ''' <summary>
    ''' VB file number from FreeFile. Semaforo_SetRed sets it, and Semaforo_SetGreen and
    ''' Semaforo_Close use it to unlock and close the file.
    ''' </summary>
    Private mFileHndl As Integer

    ''' <summary>
    ''' Late-bound session object. It is set only while a session started by Inicializar is open,
    ''' and Terminar ends and releases it.
    ''' </summary>
    Private mNxtApi As Object = Nothing

    ''' <summary>
    ''' Late-bound application-parameters object behind the ParApl properties. Inicializar creates
    ''' it only after the session starts.
    ''' </summary>
    Private mNxtParAplicacao As Object = Nothing

    Private mInitialized As Boolean = False

    Private disposed As Boolean = False

    ''' <summary>
    ''' Raw log folder as passed to Inicializar, without the lock file name, used to find the
    ''' diagnostic XML file.
    ''' </summary>
    Private mPercNxtLog As String = ""

    ''' <summary>
    ''' Last outcome of a call. ClearResult resets it and the methods refill it, so it only
    ''' describes the most recent call that touched it.
    ''' </summary>
    Private mResult As New lorreTia.SbsResult

    ''' <summary>
    ''' Defaults to GE_BUSINESS, so an instance made with the parameterless constructor targets that
    ''' library until the property is set.
    ''' </summary>
    Private mVersao As VersoesGestaoEmpresarial = VersoesGestaoEmpresarial.GE_BUSINESS


#End Region

#Region "Construtores"

    ''' <summary>
    ''' Leaves mFileName empty, so the Semaforo methods have no lock file path until Inicializar
    ''' runs.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The log folder gets cFileName appended, with a backslash added when missing. For
    ''' example, "Logs" becomes "Logs\velvovoTransito.VELVOVO". An empty or unrecognised Versao
    ''' selects GE_BUSINESS.
    ''' </summary>
    Public Sub New(ByVal NxtPercursoLog As String, ByVal Versao As String)
        mFileName = NxtPercursoLog
        If Right(mFileName, 1) = "\" Then
            mFileName = mFileName + cFileName
        Else
            mFileName = mFileName + "\" + cFileName
        End If
        ' The version codes are compared case-sensitively, so "ws2" falls through to the final
        ' Else and selects GE_BUSINESS.
        If Versao = "" Then
            Me.VersaoGestaoEmpresarial = VersoesGestaoEmpresarial.GE_BUSINESS
        ElseIf Versao = "WS2" Then
            Me.VersaoGestaoEmpresarial = VersoesGestaoEmpresarial.GE_CEM
        ElseIf Versao = "WS22" Then
            Me.VersaoGestaoEmpresarial = VersoesGestaoEmpresarial.GE_CEM2022
        ElseIf Versao = "WS22S" Then
            Me.VersaoGestaoEmpresarial = VersoesGestaoEmpresarial.GE_CEM2022_40
        Else
            Me.VersaoGestaoEmpresarial = VersoesGestaoEmpresarial.GE_BUSINESS
        End If
    End Sub

#End Region

#Region "Dispose"

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Terminar runs only on the first Dispose(True). The flag is set afterwards in every case,
        ' so repeated calls do nothing.
        If Not disposed Then
            If disposing Then
                Me.Terminar()
            Else
                'Dispose unmanaged here
            End If
        End If
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Properties"
    Public Property VersaoGestaoEmpresarial() As VersoesGestaoEmpresarial
        Get
            Return mVersao
        End Get
        Set(ByVal Value As VersoesGestaoEmpresarial)
            mVersao = Value
        End Set
    End Property
    ''' <summary>
    ''' Late-bound reads on mNxtParAplicacao, which is Nothing until Inicializar has succeeded, so
    ''' read these only while a session is open.
    ''' </summary>
    Public ReadOnly Property ParAplMoedaNacional As String
        Get
            Return mNxtParAplicacao.MoedaNacional
        End Get
    End Property
    Public ReadOnly Property ParAplRegIvaNacional As String
        Get
            Return mNxtParAplicacao.RegIvaNacional
        End Get
    End Property
#End Region

#Region "Inicialização da API"

    ' =============================================================================================================================
    ' inicializa API
    ' -----------------------------------------------------------------------------------------------------------------------------
    Public Function Inicializar(ByVal sPercWin As String, _
                                ByVal sFlLog As String, _
                                ByVal sEmp As String, _
                                ByVal sLogin As String, _
                                ByVal sPassword As String, _
                                ByVal sLoginAlt As String, _
                                ByVal sPasswordAlt As String) As lorreTia.SbsResult
        Dim lRes As Long
        Dim lErrNum As Long = 0
        Dim sErrTxt As String = String.Empty
        Dim lResult As New lorreTia.SbsResult

        ' Every exit of this method replaces mResult with lResult, so Estado afterwards reports
        ' the same outcome that was returned.
        ClearResult()
        ' Calling this twice does not open a second session. It returns a warning and leaves the
        ' current session untouched.
        If mInitialized = True Then
            lResult.Type = EnumResultType.warning
            lResult.Message = "SbsApi::Inicializar: Api já instanciada."
            mResult = lResult
            Return lResult
        End If

        ' Rebuilds the lock file path from the log folder, overriding any path the constructor
        ' set, for example "C:\Logs\" becomes "C:\Logs\" plus cFileName.
        mFileName = sFlLog
        If Right(mFileName, 1) = "\" Then
            mFileName = mFileName + cFileName
        Else
            mFileName = mFileName + "\" + cFileName
        End If

        mPercNxtLog = sFlLog
        ' The generic "BaseNext" name is mapped by GenericCreateApiObject to the session class of
        ' the selected version. On failure it returns Nothing, and the final Else copies its
        ' error.
        mNxtApi = GenericCreateApiObject("SageNGCOApi.BaseNext")
        If Not IsNothing(mNxtApi) Then
            mNxtApi.PercLOG = sFlLog
            mNxtApi.PercIni = sPercWin
            mNxtApi.Empresa = sEmp
            mNxtApi.Login = sLogin
            mNxtApi.Password = sPassword
            mNxtApi.Api_Debug = True

            ' Iniciar returns 0 on success. Any other value sends the code to the diagnostic XML
            ' for the error number and text.
            lRes = mNxtApi.Iniciar()
            If lRes = 0 Then
                lResult.Type = EnumResultType.success
                lResult.Message = "SbsApi::Inicializar. OK 1ª tentativa : para o utilizador " + sLogin + " na empresa " + sEmp
            Else
                Me.LoadNextErrorFromDiagnostico(lErrNum, sErrTxt)
                lResult.Type = EnumResultType.warning
                lResult.Message = "SbsApi::Inicializar. Erro na 1ª tentativa : para o utilizador " + sLogin + " na empresa " + sEmp + vbCrLf + sErrTxt
                ' The alternative credentials are tried only when sLoginAlt is not empty. A
                ' success on the second attempt still ends as a warning, and the warning keeps the
                ' first error's text.
                If sLoginAlt <> "" Then
                    mNxtApi.PercLOG = sFlLog
                    mNxtApi.PercIni = sPercWin
                    mNxtApi.Empresa = sEmp
                    mNxtApi.Login = sLoginAlt
                    mNxtApi.Password = sPasswordAlt

                    lRes = mNxtApi.Iniciar()
                    If lRes = 0 Then
                        lResult.Type = EnumResultType.warning
                        lResult.Message = lResult.Message + vbCrLf + "SbsApi::Inicializar. OK 2ª tentativa : para o utilizador " + sLoginAlt + " na empresa " + sEmp
                    Else
                        Me.LoadNextErrorFromDiagnostico(lErrNum, sErrTxt)
                        lResult.Type = EnumResultType.error
                        lResult.Message = "SbsApi::Inicializar. Erro na 2ª tentativa : para o utilizador " + sLoginAlt + " na empresa " + sEmp + vbCrLf + sErrTxt
                    End If
                Else
                    Me.LoadNextErrorFromDiagnostico(lErrNum, sErrTxt)
                    lResult.Type = EnumResultType.error
                    lResult.Message = "SbsApi::Inicializar. Erro na 1ª tentativa : para o utilizador " + sLogin + " na empresa " + sEmp + vbCrLf + sErrTxt
                End If
            End If

            ' lRes holds the code of the last Iniciar attempt. On failure the session object is
            ' released so that a later Inicializar can start from scratch.
            If lRes <> 0 Then
                If Not IsNothing(mNxtApi) Then
                    Me.ReleaseComObject(mNxtApi)
                End If
                mNxtApi = Nothing
                mInitialized = False
                lResult.Type = EnumResultType.error
                lResult.Message = lResult.Message + "SbsApi::Inicializar: Não foi possivel iniciar a API."
            Else
                ' Created only after Iniciar succeeds. mInitialized becomes True only when both
                ' objects exist, which is the state Terminar checks.
                mNxtParAplicacao = GenericCreateApiObject("SageNGCOApi.ParametrosAplicacao")

                If IsNothing(mNxtParAplicacao) Then
                    lResult.Type = EnumResultType.error
                    lResult.Message = "SbsApi::Inicializar: Não foi possivel inicializar Parametros da Aplicãção da API."
                    ' The session started, so it is ended and released here: Terminar would not.
                    mNxtApi.Terminar()
                    Me.ReleaseComObject(mNxtApi)
                    mNxtApi = Nothing
                Else
                    mInitialized = True
                End If
            End If
        Else
            ' GenericCreateApiObject could not create the session object. Its error, left in
            ' mResult, is copied so that the returned result carries the reason.
            lResult.Type = mResult.Type
            lResult.Message = mResult.Message
        End If
        mResult = lResult
        Return lResult
    End Function

    ''' <summary>
    ''' Also runs from Dispose(True). Without an open session it only sets a warning in mResult and
    ''' releases nothing.
    ''' </summary>
    Public Sub Terminar()
        ClearResult()
        If Me.mInitialized <> True Then
            mResult.Type = EnumResultType.warning
            mResult.Message = "SbsApi::Terminar: Terminar com Initialized=false."
            Exit Sub
        End If
        If IsNothing(mNxtApi) Then
            mResult.Type = EnumResultType.warning
            mResult.Message = "SbsApi::Terminar: Terminar com mNxtApi=nothing."
            Exit Sub
        End If

        Dim lRes As Long
        ' The calls run in one Try. If mNxtApi.Terminar throws, neither object is released and
        ' mInitialized stays True, so a later call tries again.
        Try
            lRes = mNxtApi.Terminar()
            Me.ReleaseComObject(mNxtApi)
            mNxtApi = Nothing

            Me.ReleaseComObject(mNxtParAplicacao)
            mNxtParAplicacao = Nothing
            mInitialized = False
        Catch lException As Exception
            mResult.Type = EnumResultType.error
            mResult.Message = "SbsApi::Terminar: Terminar com erro; " + lException.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns mResult as the last method that touched it left it.
    ''' </summary>
    Public Function Estado() As lorreTia.SbsResult
        Return mResult
    End Function

    ''' <summary>
    ''' Reads the first error that the API wrote to its XML diagnostic file in mPercNxtLog. Both
    ''' ByRef outputs are reset first, so a missing file or any exception leaves 0 and an empty
    ''' text.
    ''' </summary>
    Private Sub LoadNextErrorFromDiagnostico(ByRef lErrNum As Long, ByRef sErrTxt As String)
        Dim sFile As String = ""
        Dim xLogFile As New XDocument()
        Dim xErros As IEnumerable(Of XElement) = Nothing

        Try
            sFile = mPercNxtLog + "\SageBGCOApi.xml"

            sErrTxt = ""
            lErrNum = 0
            ' The file name depends on mVersao. Every GE_CEM variant shares one file, and the
            ' value set before the If remains for any other value.
            If mVersao = VersoesGestaoEmpresarial.GE_Next Then
                sFile = mPercNxtLog + "\SageNGCOApi.xml"
            ElseIf mVersao = VersoesGestaoEmpresarial.GE_BUSINESS Then
                sFile = mPercNxtLog + "\SageBGCOApi.xml"
            ElseIf mVersao = VersoesGestaoEmpresarial.GE_CEM Or mVersao = VersoesGestaoEmpresarial.GE_CEM2022 Or mVersao = VersoesGestaoEmpresarial.GE_CEM2022_40 Then
                sFile = mPercNxtLog + "\Sage1GCOApi.xml"
            End If

            If File.Exists(sFile) Then
                xLogFile = XDocument.Load(sFile)

                ' For a file that holds <ERRO><NUM>12</NUM><MSG>x</MSG></ERRO>, lErrNum becomes 12
                ' and sErrTxt becomes "x". Only the first ERRO element counts.
                xErros = (From xError In xLogFile.Descendants("ERRO") Select xError)
                If xErros.Count > 0 Then
                    With xErros.First
                        ' A non-numeric NUM makes CInt throw before MSG is read. The empty Catch
                        ' then leaves lErrNum 0 and sErrTxt empty.
                        lErrNum = CInt(.Descendants("NUM").Value)
                        sErrTxt = .Descendants("MSG").Value
                    End With
                Else
                End If
            End If
        Catch lEx As Exception
        Finally
        End Try
    End Sub

#End Region

#Region "Clientes"


    ' =============================================================================================================================
    ' Cliente
    ' =============================================================================================================================

    Public Function ClienteAlocar() As Object
        ' Returns an empty client object, or Nothing with the error in mResult. The caller owns
        ' the object and releases it with GenericReleaseApiObject.
        Dim jCli As Object = Nothing
        Dim lRes As Long = 0

        ClearResult()
        Try
            jCli = GenericCreateApiObject("SageNGCOApi.Clientes")
            If IsNothing(jCli) Then
                mResult.Type = EnumResultType.error
                mResult.Message = "SbsApi::ClienteAlocar Erro: Não foi possivel alocar cliente"
            End If
        Catch lEx As Exception
            mResult.Type = EnumResultType.error
            mResult.Message = "SbsApi::ClienteAlocar Erro: " + lEx.Message
            GenericReleaseApiObject(jCli)
        End Try
        Return jCli
    End Function

    ''' <summary>
    ''' Allocates a client object and loads sCodCli into it. If ler returns non-zero, mResult holds
    ''' the error but the object is still returned, so callers check Estado before trusting its
    ''' fields.
    ''' </summary>
    Public Function ClienteLer(ByVal sCodCli As String) As Object
        Dim jCli As Object = Nothing
        Dim lRes As Long = 0

        ClearResult()
        Try
            jCli = GenericCreateApiObject("SageNGCOApi.Clientes")
            If IsNothing(jCli) Then
                mResult.Type = EnumResultType.error
                mResult.Message = "SbsApi::ClienteAlocar Erro: Não foi possivel alocar cliente"
            Else
                lRes = jCli.ler(sCodCli)
                If lRes <> 0 Then
                    mResult.Type = EnumResultType.error
                    mResult.Message = "SbsApi::ClienteInserir " + jCli.UltimaMensagem()
                End If
            End If
        Catch lEx As Exception
            mResult.Type = EnumResultType.error
            mResult.Message = "SbsApi::ClienteAlocar Erro: " + lEx.Message
            GenericReleaseApiObject(jCli)
            jCli = Nothing
        End Try
        Return jCli
    End Function

    ''' <summary>
    ''' Runs Validar before Inserir and stops at the first non-zero code, with the object's last
    ''' message in the result. mResult is not touched, so only the returned result reports the
    ''' outcome.
    ''' </summary>
    Public Function ClienteInserir(ByVal oCli As Object) As lorreTia.SbsResult
        Dim iResult As New lorreTia.SbsResult
        Dim lRes As Long = 0

        Try
            If oCli.Validar() <> 0 Then
                iResult.Type = lorreTia.EnumResultType.error
                iResult.Message = "SbsApi::ClienteInserir " + oCli.UltimaMensagem()
                Return iResult
            End If

            lRes = oCli.Inserir()
            If lRes <> 0 Then
                iResult.Type = lorreTia.EnumResultType.error
                iResult.Message = "SbsApi::ClienteInserir " + oCli.UltimaMensagem()
                Return iResult
            End If
        Catch lEx As Exception
            iResult.Type = lorreTia.EnumResultType.error
            iResult.Message = "SbsApi::ClienteInserir Erro " + lEx.Message
            ' COM and late-binding failures often wrap the useful text in the inner exception, so
            ' both messages are kept, one per line.
            If Not IsNothing(lEx.InnerException) Then
                iResult.Message = iResult.Message + vbCrLf + lEx.InnerException.Message
            End If
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Same flow as ClienteInserir but saves with Alterar. The caller must pass an object
    ''' previously loaded, for example by ClienteLer.
    ''' </summary>
    Public Function ClienteAlterar(ByVal oCli As Object) As lorreTia.SbsResult
        Dim iResult As New lorreTia.SbsResult
        Dim lRes As Long = 0

        Try
            If oCli.Validar() <> 0 Then
                iResult.Type = lorreTia.EnumResultType.error
                iResult.Message = "SbsApi::ClienteAlterar " + oCli.UltimaMensagem()
                Return iResult
            End If

            lRes = oCli.Alterar()
            If lRes <> 0 Then
                iResult.Type = lorreTia.EnumResultType.error
                iResult.Message = "SbsApi::ClienteAlterar " + oCli.UltimaMensagem()
                Return iResult
            End If
        Catch lEx As Exception
            iResult.Type = lorreTia.EnumResultType.error
            iResult.Message = "SbsApi::ClienteAlterar Erro " + lEx.Message
            If Not IsNothing(lEx.InnerException) Then
                iResult.Message = iResult.Message + vbCrLf + lEx.InnerException.Message
            End If
        End Try
        Return iResult
    End Function


#End Region

#Region "CreditosCliente"


#End Region

#Region "Documento Comercial"

    ' =============================================================================================================================
    ' Documento Comercial
    ' =============================================================================================================================

    Public Function DocComercialLer(ByVal sTpDoc As String, ByVal lNumDoc As Long, ByVal Serie As String, ByVal iAno As Integer) As Object

        ' Returns the document loaded by type, number, series and year, or Nothing. On a Ler
        ' failure the object is released here and the reason goes to mResult.
        Dim jDoc As Object = Nothing
        Dim lRes As Long = 0
        ClearResult()
        Try
            jDoc = DocComercialAlocar()
            If Not IsNothing(jDoc) Then
                lRes = jDoc.Ler(sTpDoc, lNumDoc, Serie, iAno)
                If lRes <> 0 Then
                    mResult.Type = EnumResultType.error
                    mResult.Message = "SbsApi::DocComercialLer Erro: " + jDoc.UltimaMensagem()
                    GenericReleaseApiObject(jDoc)
                    jDoc = Nothing
                End If
            End If
        Catch lEx As Exception
            mResult.Type = EnumResultType.error
            mResult.Message = "SbsApi::DocComercialLer Erro: " + lEx.Message
            GenericReleaseApiObject(jDoc)
            jDoc = Nothing
        End Try

        Return jDoc
    End Function


    ''' <summary>
    ''' Reads the document and then removes it. The Finally releases the COM object on every path,
    ''' including the early Return.
    ''' </summary>
    Public Function DocComercialDelete(ByVal sTpDoc As String, ByVal lNumDoc As Long, ByVal Serie As String, ByVal iAno As Integer) As lorreTia.SbsResult
        Dim iResult As New lorreTia.SbsResult
        Dim jDoc As Object = Nothing
        Dim lRes As Long = 0

        ClearResult()
        Try
            jDoc = DocComercialAlocar()
            ' A failed allocation has already put its error in mResult, which is returned directly
            ' instead of iResult.
            If IsNothing(jDoc) Then
                Return mResult
            End If

            lRes = jDoc.Ler(sTpDoc, lNumDoc, Serie, iAno)
            If lRes <> 0 Then
                iResult.Type = EnumResultType.error
                iResult.Message = "SbsApi::DocComercialDelete Erro: " + jDoc.UltimaMensagem()
            Else
                lRes = jDoc.Remover()
                If lRes <> 0 Then
                    iResult.Type = EnumResultType.error
                    iResult.Message = "SbsApi::DocComercialDelete Erro: " + jDoc.UltimaMensagem()
                End If
            End If
        Catch lEx As Exception
            iResult.Type = EnumResultType.error
            iResult.Message = "SbsApi::DocComercialDelete Erro: " + lEx.Message
        Finally
            GenericReleaseApiObject(jDoc)
        End Try
        ' The outcome is stored in mResult as well as returned, so Estado agrees with the return
        ' value.
        mResult = iResult
        Return iResult

    End Function

    ''' <summary>
    ''' With bCriar True, validates and inserts oDoc and, when bFinalizar is also True, finalizes
    ''' it. With bCriar False, validates and saves with Alterar, and bFinalizar is ignored. oDoc is
    ''' ByRef because finalizing replaces it with a new object.
    ''' </summary>
    Public Function DocComercialFinalizar(ByRef oDoc As Object, ByVal iOrigem As Integer, ByVal bCriar As Boolean, ByVal bFinalizar As Boolean) As lorreTia.SbsResult
        Dim iResult As New lorreTia.SbsResult
        Dim lRes As Long
        Dim sTipoDoc As String = ""
        Dim lNumeroDoc As Long = 0
        Dim sSerieDoc As String = ""
        Dim iAnoDoc As Short = 0

        ClearResult()
        Try
            ' Origem must be set before Validar, since validation runs on the document as
            ' configured.
            oDoc.Origem = iOrigem
            lRes = oDoc.Validar()

            If lRes = 0 Then

                If bCriar = True Then
                    lRes = oDoc.Inserir()
                    If lRes = 0 Then
                        If bFinalizar = True Then
                            ' The document's key is taken from the inserted header before the
                            ' object is released, because Finalizar runs on a fresh object that is
                            ' given that key.
                            sTipoDoc = oDoc.cab.TipoDocumento
                            lNumeroDoc = oDoc.cab.NossoNoDocumento
                            sSerieDoc = oDoc.cab.Serie
                            iAnoDoc = oDoc.cab.Ano
                            Me.GenericReleaseApiObject(oDoc)
                            ' The caller receives this new object through the ByRef parameter. If
                            ' allocation returns Nothing, the Finalizar call below throws and the
                            ' Catch reports it.
                            oDoc = Me.DocComercialAlocar()

                            lRes = oDoc.Finalizar(iAnoDoc, sTipoDoc, sSerieDoc, lNumeroDoc)
                            If lRes <> 0 Then
                                iResult.Type = EnumResultType.error
                                iResult.Message = "SbsApi::DocComercialFinalizar Api Finalizar : " + oDoc.UltimaMensagem()
                            End If
                        End If
                    End If
                Else
                    lRes = oDoc.Alterar()
                End If
            End If

            ' Any non-zero code from Validar, Inserir, Finalizar or Alterar reaches here, and this
            ' message replaces the one set above.
            If lRes <> 0 Then
                iResult.Type = EnumResultType.error
                iResult.Message = "SbsApi::DocComercialFinalizar Api Validar : " + oDoc.UltimaMensagem()
            End If
        Catch lEx As Exception
            iResult.Type = EnumResultType.error
            iResult.Message = "SbsApi::DocComercialFinalizar Erro: " + lEx.Message
        End Try
        mResult = iResult
        Return iResult
    End Function

    ''' <summary>
    ''' Creates an empty commercial-document object. GenericCreateApiObject has already reset
    ''' mResult and put in it any allocation error, so Nothing here comes with a reason in Estado.
    ''' </summary>
    Public Function DocComercialAlocar() As Object
        Dim jDoc As Object = Nothing
        Try
            jDoc = GenericCreateApiObject("SageNGCOApi.DocumentoComercial")
        Catch lEx As Exception
            mResult.Type = EnumResultType.error
            mResult.Message = "SbsApi::DocComercialAlocar Erro: " + lEx.Message
            GenericReleaseApiObject(jDoc)
        End Try
        Return jDoc
    End Function

    ''' <summary>
    ''' Creates a document-line object. A Nothing result carries its reason in mResult, as in
    ''' DocComercialAlocar.
    ''' </summary>
    Public Function DocComercialLinhaAlocar() As Object
        Dim jDocGCLin As Object = Nothing
        Try
            jDocGCLin = GenericCreateApiObject("SageNGCOApi.DocumentosGcLin")
        Catch lEx As Exception
            mResult.Type = EnumResultType.error
            mResult.Message = "SbsApi::DocComercialLinhaAlocar Erro: " + lEx.Message
            GenericReleaseApiObject(jDocGCLin)
        End Try
        Return jDocGCLin
    End Function

    ''' <summary>
    ''' Creates a lot-line object for a document line, with the same Nothing and mResult behaviour
    ''' as the other allocators.
    ''' </summary>
    Public Function DocComercialLinhaLotesAlocar() As Object
        Dim jLotesLin As Object = Nothing
        Try
            jLotesLin = GenericCreateApiObject("SageNGCOApi.LotesLinha")
        Catch lEx As Exception
            mResult.Type = EnumResultType.error
            mResult.Message = "SbsApi::DocComercialLinhaLotesAlocar Erro: " + lEx.Message
            GenericReleaseApiObject(jLotesLin)
        End Try
        Return jLotesLin
    End Function

    ''' <summary>
    ''' Creates a serial-number line object, with the same Nothing and mResult behaviour as the
    ''' other allocators.
    ''' </summary>
    Public Function DocComercialLinhaNumSeriesAlocar() As Object
        Dim jLotesLin As Object = Nothing
        Try
            jLotesLin = GenericCreateApiObject("SageNGCOApi.NumSerieLinha")
        Catch lEx As Exception
            mResult.Type = EnumResultType.error
            mResult.Message = "SbsApi::DocComercialLinhaNumSeriesAlocar Erro: " + lEx.Message
            GenericReleaseApiObject(jLotesLin)
        End Try
        Return jLotesLin
    End Function


#End Region

#Region "Generic Objects Create/Release"

    ' =============================================================================================================================
    ' Generic Objects Create/Release
    ' =============================================================================================================================

    ' =============================================================================================================================
    ' Instancia um objecto Api
    ' -----------------------------------------------------------------------------------------------------------------------------
    ' sObjectName: Nome do objecto
    ' -----------------------------------------------------------------------------------------------------------------------------
    Public Function GenericCreateApiObject(ByVal sObjectName As String) As Object
        Dim oResult As Object = Nothing
        Dim sTypeObj As String
        Dim sApiName As String = String.Empty
        Dim nIPos As Integer

        ' Resets mResult, so any error a caller stored before calling this is lost.
        ClearResult()
        ' validaçao do objecto
        nIPos = InStr(sObjectName, ".")
        If (nIPos > 0) Then
            Try
                ' The generic session name "BaseNext" is matched case-insensitively and renamed
                ' for each version, except GE_Next, which keeps it. For example, with GE_CEM a
                ' name ending ".BaseNext" becomes the GE_CEM library prefix followed by
                ' ".Base100C". Other type names pass through unchanged.
                sTypeObj = Mid(sObjectName, nIPos + 1)
                Select Case mVersao
                    Case VersoesGestaoEmpresarial.GE_BUSINESS
                        sApiName = cSageAPINameV2016
                        sTypeObj = IIf(UCase(sTypeObj) = "BASENEXT", "BaseBusiness", sTypeObj)
                    Case VersoesGestaoEmpresarial.GE_CEM
                        sApiName = cSageAPINameV100C
                        sTypeObj = IIf(UCase(sTypeObj) = "BASENEXT", "Base100C", sTypeObj)
                    Case VersoesGestaoEmpresarial.GE_CEM2022
                        sApiName = cSageAPINameV100C2022
                        sTypeObj = IIf(UCase(sTypeObj) = "BASENEXT", "Base100C", sTypeObj)
                    Case VersoesGestaoEmpresarial.GE_CEM2022_40
                        sApiName = cSageAPINameV100C2022S
                        sTypeObj = IIf(UCase(sTypeObj) = "BASENEXT", "Base100C", sTypeObj)
                    Case VersoesGestaoEmpresarial.GE_Next
                        sApiName = cSageAPINameV2
                    ' Covers values outside the enum, such as an integer cast to it, by using the
                    ' GE_BUSINESS library.
                    Case Else       ' para evitar erros
                        sApiName = cSageAPINameV2016
                        sTypeObj = IIf(UCase(sTypeObj) = "BASENEXT", "BaseBusiness", sTypeObj)
                End Select
                ' Up to three creation attempts with a one-second pause between them, so a
                ' persistent failure costs about two seconds before returning Nothing.
                oResult = AlocarComObject(sApiName + "." + sTypeObj)
                ' tenta duas vezes
                If IsNothing(oResult) Then
                    System.Threading.Thread.Sleep(1000)
                    oResult = AlocarComObject(sApiName + "." + sTypeObj)
                End If
                If IsNothing(oResult) Then
                    System.Threading.Thread.Sleep(1000)
                    oResult = AlocarComObject(sApiName + "." + sTypeObj)
                End If
                If IsNothing(oResult) Then
                    mResult.Type = EnumResultType.error
                    ' mResult.Message already holds the last AlocarComObject error, because
                    ' AlocarComObject clears mResult on each attempt. This text is appended to it.
                    mResult.Message = mResult.Message + vbCrLf + "BaseXGCOApi::GenericCreateApiObject : Objecto" + sObjectName + " Não foi possivel alocar."
                End If
            Catch lEx As Exception
                mResult.Type = EnumResultType.error
                mResult.Message = "SbsApi::GenericCreateApiObject : Erro ao criar objecto" + sObjectName + " . " + lEx.Message
            End Try
        Else
            mResult.Type = EnumResultType.error
            mResult.Message = "SbsApi::GenericCreateApiObject : Objecto" + sObjectName + " Inválido ou desconhecido."
        End If
        Return oResult
    End Function

    ' =============================================================================================================================
    ' Destroi um objecto Api
    ' -----------------------------------------------------------------------------------------------------------------------------
    ' sObjName: Objecto 
    ' -----------------------------------------------------------------------------------------------------------------------------
    Public Sub GenericReleaseApiObject(ByRef obj As Object)
        ' Releases the caller's reference on the COM object. Any exception is swallowed, as is
        ' passing Nothing.
        ReleaseComObject(obj)
    End Sub

#End Region

#Region "Semaforo"

    '============================================================================================================================= 
    '   Verifica se existe o ficheiro para efectuar o controlo de concorrencia de inicializações 
    '============================================================================================================================= 
    Public Function Semaforo_SetRed() As Boolean
        ' Returns True only when record 1 of the lock file was locked, meaning this process may
        ' proceed. Each holder must call Semaforo_SetGreen afterwards.
        Dim bRes As Boolean = False

        If Me.Semaforo_Create = True Then
            Try
                mFileHndl = FreeFile()
                ' Shared mode lets every competing process open the file, so the byte-range Lock
                ' below, not the open, decides who waits.
                FileOpen(mFileHndl, mFileName, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)

                ' Up to ten lock attempts, one second apart, so a busy semaphore is waited on for
                ' about ten seconds. If every attempt fails the file stays open under mFileHndl,
                ' and Semaforo_Close closes it.
                For i As Integer = 1 To 10
                    Try
                        Lock(mFileHndl, 1)
                        bRes = True
                        Exit For
                    Catch lEx As Exception
                        Thread.Sleep(1000)
                    End Try
                Next i
            Catch lEx As Exception
            End Try
        End If

        Return bRes
    End Function

    '============================================================================================================================= 
    '   Liberta o ficheiro para efectuar o controlo de concorrencia de inicializações 
    '============================================================================================================================= 
    Public Function Semaforo_SetGreen() As Boolean
        ' Always returns True. Unlock and close errors, such as when no lock was taken, are
        ' swallowed.
        Dim bRes As Boolean = True

        Try
            Unlock(mFileHndl, 1)
            FileClose(mFileHndl)
        Catch lEx As Exception
        End Try
        Return bRes
    End Function

    '============================================================================================================================= 
    '   Cria o ficheiro para efectuar o controlo de concorrencia de inicializações 
    '============================================================================================================================= 
    Private Function Semaforo_Create() As Boolean
        ' Returns False only when the file is missing and cannot be created, for example when the
        ' log folder does not exist. An existing file is reused.
        Dim bRes As Boolean = True
        Dim oFile As FileStream = Nothing

        Try
            If Not File.Exists(mFileName) Then
                oFile = File.Create(mFileName)
                oFile.Close()
            End If
        Catch lEx As Exception
            bRes = False
        End Try
        Return bRes

    End Function

    '============================================================================================================================= 
    '   Destroi o "semaforo" para efectuar o controlo de concorrencia de inicializações 
    '============================================================================================================================= 
    Public Function Semaforo_Close() As Boolean
        ' Closes the lock file without unlocking it, for use after Semaforo_SetRed returned False.
        ' Always returns True.
        Dim bRes As Boolean = True
        Try
            FileClose(mFileHndl)
        Catch lEx As Exception

        End Try
        Return bRes
    End Function


#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Resets the shared result to success with an empty message and error 0. Most public methods
    ''' call it first, and so do GenericCreateApiObject and AlocarComObject.
    ''' </summary>
    Private Sub ClearResult()
        mResult.Type = lorreTia.EnumResultType.success
        mResult.Message = ""
        mResult.Erro = 0
    End Sub

    ''' <summary>
    ''' Marshal.ReleaseComObject lowers the runtime wrapper's COM reference count. An exception,
    ''' such as for a non-COM object, is swallowed, and a full garbage collection runs after every
    ''' release.
    ''' </summary>
    Private Sub ReleaseComObject(ByVal obj As Object)
        Try
            Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch lEx As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Late-bound creation by ProgID through CreateObject. On failure it returns Nothing and leaves
    ''' in mResult the name, the message and the HResult for diagnosis.
    ''' </summary>
    Private Function AlocarComObject(ByVal sObjName As String) As Object
        Dim aComObject As Object = Nothing

        ClearResult()
        Try
            ' aloca classe pedida
            aComObject = CreateObject(sObjName)
        Catch ex As Exception
            mResult.Type = EnumResultType.error
            mResult.Message = "SbsApi::AlocarComObject : " + sObjName + " Mensagem " + ex.Message + " Erro Nº " + CStr(ex.HResult)
            aComObject = Nothing
        End Try
        Return aComObject
    End Function
#End Region


End Class
