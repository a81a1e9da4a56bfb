' Loads the connector's settings once, at construction, from one of two sources and exposes them
' as read-only properties. When the shared SbsHlpDb.mConfigFile path is empty the values come from
' the application's AppSettings; otherwise ReadConfigFile reads them from that INI file by key and
' section. Stored passwords pass through DesencriptaX as they are read, so the properties hand out
' the decrypted form. A few properties reshape the raw text on every read: the log path gains a
' trailing backslash, the log-level strings map to EnumTipoLog, and the finalise flag becomes a
' Boolean.
Imports System.IO
Imports System.Configuration

Public Class WsSettings

    ''' <summary>
    ''' Every field starts as an empty string except mAppVersion, which stays Nothing until a source
    ''' sets it; the AppSettings branch can also leave any field as Nothing when its key is absent.
    ''' </summary>
    Dim mDBModo As String = ""
    Dim mDBUser As String = ""
    Dim mDBPassword As String = ""
    Dim mDBBaseDados As String = ""
    Dim mDBServer As String = ""
    Dim mLogTipo As String = ""
    Dim mLogTipoArtigos As String = ""
    Dim mLogTipoClientes As String = ""
    Dim mLogPercurso As String = ""
    Dim mApiPercursoNextWin As String = ""
    Dim mApiEmpresa As String = ""
    Dim mApiUser As String = ""
    Dim mApiPassword As String = ""
    Dim mApiUserAlt As String = ""
    Dim mApiPasswordAlt As String = ""
    Dim mApiPercursoLog As String = ""
    Dim mArtigoDefault As String = ""
    Dim mClienteDefault As String = ""
    Dim mFornecedorDefault As String = ""
    Dim mArtPortes As String = ""
    Dim mDocEncTipoDoc As String = ""
    Dim mDocEncSector As String = ""
    Dim mDocEncSerie As String = ""
    Dim mDocEncArmazem As String = ""
    ''' <summary>
    ''' Filled only by the AppSettings branch; the INI branch never reads it.
    ''' </summary>
    Dim mDocEncFinaliza As String = ""
    ''' <summary>
    ''' The DocEpr and DocCin fields are filled only by the INI branch, so under AppSettings they
    ''' keep their empty initial values.
    ''' </summary>
    Dim mDocEprTipoDoc As String = ""
    Dim mDocEprSector As String = ""
    Dim mDocEprSerie As String = ""
    Dim mDocEprArmazem As String = ""
    Dim mDocCinTipoDoc As String = ""
    Dim mDocCinSector As String = ""
    Dim mDocCinSerie As String = ""
    Dim mDocCinArmazem As String = ""
    Dim mAppVersion As String
    ''' <summary>
    ''' These three are filled only by the AppSettings branch, so under an INI file they stay empty.
    ''' </summary>
    Dim mDocModelo As String = ""
    Dim mDocModeloPerc As String = ""
    Dim mDocDestPerc As String = ""

    ''' <summary>
    ''' The source is chosen once, here, from SbsHlpDb.mConfigFile, so that value must be set before
    ''' the instance is built; changing it later does not reload an existing instance.
    ''' </summary>
    Sub New()
        ' The two branches do not load the same set of keys, and whatever a branch skips keeps its
        ' initial value.
        If SbsHlpDb.mConfigFile = "" Then

            ' AppSettings returns Nothing for a key that is absent, so a missing entry replaces
            ' the field's default with Nothing rather than failing here.
            mApiEmpresa = ConfigurationManager.AppSettings("ApiEmpresa")
            mApiUser = ConfigurationManager.AppSettings("ApiUser")
            mApiPassword = ConfigurationManager.AppSettings("ApiPassword")
            mApiUserAlt = ConfigurationManager.AppSettings("ApiUserAlt")
            mApiPasswordAlt = ConfigurationManager.AppSettings("ApiPasswordAlt")
            mApiPercursoLog = ConfigurationManager.AppSettings("ApiPercursoLog")
            ' The key ApiPercursoNext fills mApiPercursoNextWin, which the ApiPercursoWin property
            ' returns.
            mApiPercursoNextWin = ConfigurationManager.AppSettings("ApiPercursoNext")

            ' Decryption runs after the raw reads; if DesencriptaX hits a CryptographicException
            ' the password becomes an empty string rather than the stored text.
            mApiPassword = DesencriptaX(mApiPassword)
            mApiPasswordAlt = DesencriptaX(mApiPasswordAlt)

            mDBModo = ConfigurationManager.AppSettings("BDModo")
            mDBUser = ConfigurationManager.AppSettings("BDUser")
            mDBPassword = ConfigurationManager.AppSettings("BDPassword")
            mDBBaseDados = ConfigurationManager.AppSettings("BDBaseDados")
            mDBServer = ConfigurationManager.AppSettings("BDServer")

            mDBPassword = DesencriptaX(mDBPassword)

            ' The level values read here are turned into EnumTipoLog by LogTipo, LogTipoArtigos
            ' and LogTipoClientes.
            mLogTipo = ConfigurationManager.AppSettings("velvovoTipoLog")
            mLogTipoArtigos = ConfigurationManager.AppSettings("velvovoTipoLogArtigos")
            mLogTipoClientes = ConfigurationManager.AppSettings("velvovoTipoLogClientes")
            mLogPercurso = ConfigurationManager.AppSettings("velvovoPercursoLog")

            mDocEncTipoDoc = ConfigurationManager.AppSettings("DocEncTipoDoc")
            mDocEncSector = ConfigurationManager.AppSettings("DocEncSector")
            mDocEncSerie = ConfigurationManager.AppSettings("DocEncSerie")
            mDocEncArmazem = ConfigurationManager.AppSettings("DocEncArmazem")
            mDocEncFinaliza = ConfigurationManager.AppSettings("DocEncFinaliza")

            mArtigoDefault = ConfigurationManager.AppSettings("ArtigoDefault")
            mClienteDefault = ConfigurationManager.AppSettings("ClienteDefault")
            mFornecedorDefault = ConfigurationManager.AppSettings("FornecedorDefault")
            mArtPortes = ConfigurationManager.AppSettings("ArtPortes")

            ' WSVersao is the only source of mAppVersion, so AppVersao returns Nothing when this
            ' key is missing.
            mAppVersion = ConfigurationManager.AppSettings("WSVersao")

            mDocModelo = ConfigurationManager.AppSettings("DocModelo")
            mDocModeloPerc = ConfigurationManager.AppSettings("DocModeloPerc")
            mDocDestPerc = ConfigurationManager.AppSettings("DocDestPerc")
        Else
            Call ReadConfigFile(SbsHlpDb.mConfigFile)
        End If

    End Sub

    ''' <summary>
    ''' Each IniFile.Read call passes the key first and the section second. Being public, it can be
    ''' called again on a live instance; fields it does not read keep whatever they held before.
    ''' </summary>
    Public Sub ReadConfigFile(ByVal sFileName As String)

        ' Fields are assigned one at a time, so if a read fails partway the exception reaches the
        ' caller with the earlier fields already overwritten and the later ones unchanged.
        Try
            Dim sIniFile As New IniFile(sFileName)


            mApiEmpresa = sIniFile.Read("ApiEmpresa", "Api Next")
            mApiUser = sIniFile.Read("ApiUser", "Api Next")
            mApiPassword = sIniFile.Read("ApiPassword", "Api Next")
            mApiUserAlt = sIniFile.Read("ApiUserAlt", "Api Next")
            mApiPasswordAlt = sIniFile.Read("ApiPasswordAlt", "Api Next")
            mApiPercursoLog = sIniFile.Read("ApiPercursoLog", "Api Next")
            mApiPercursoNextWin = sIniFile.Read("ApiPercursoNext", "Api Next")

            mApiPassword = DesencriptaX(mApiPassword)
            mApiPasswordAlt = DesencriptaX(mApiPasswordAlt)

            mDBModo = sIniFile.Read("BDModo", "MS SqlServer")
            mDBUser = sIniFile.Read("BDUser", "MS SqlServer")
            mDBPassword = sIniFile.Read("BDPassword", "MS SqlServer")
            mDBBaseDados = sIniFile.Read("BDBaseDados", "MS SqlServer")
            mDBServer = sIniFile.Read("BDServer", "MS SqlServer")

            mDBPassword = DesencriptaX(mDBPassword)

            mLogTipo = sIniFile.Read("velvovoTipoLog", "Log Conetor")
            mLogTipoArtigos = sIniFile.Read("velvovoTipoLogArtigos", "Log Conetor")
            mLogTipoClientes = sIniFile.Read("velvovoTipoLogClientes", "Log Conetor")
            mLogPercurso = sIniFile.Read("velvovoPercursoLog", "Log Conetor")
            ' Here the version comes from the Log Conetor section under the same WSVersao key used
            ' in AppSettings.
            mAppVersion = sIniFile.Read("WSVersao", "Log Conetor")


            mArtigoDefault = sIniFile.Read("ArtigoDefault", "Entidades Padrao")
            mClienteDefault = sIniFile.Read("ClienteDefault", "Entidades Padrao")
            mFornecedorDefault = sIniFile.Read("FornecedorDefault", "Entidades Padrao")
            mArtPortes = sIniFile.Read("ArtPortes", "Entidades Padrao")

            mDocEncTipoDoc = sIniFile.Read("DocEncTipoDoc", "Documentos")
            mDocEncSector = sIniFile.Read("DocEncSector", "Documentos")
            mDocEncSerie = sIniFile.Read("DocEncSerie", "Documentos")
            mDocEncArmazem = sIniFile.Read("DocEncArmazem", "Documentos")
            mDocEprTipoDoc = sIniFile.Read("DocEprTipoDoc", "Documentos")
            mDocEprSector = sIniFile.Read("DocEprSector", "Documentos")
            mDocEprSerie = sIniFile.Read("DocEprSerie", "Documentos")
            mDocEprArmazem = sIniFile.Read("DocEprArmazem", "Documentos")
            mDocCinTipoDoc = sIniFile.Read("DocCinTipoDoc", "Documentos")
            mDocCinSector = sIniFile.Read("DocCinSector", "Documentos")
            mDocCinSerie = sIniFile.Read("DocCinSerie", "Documentos")
            mDocCinArmazem = sIniFile.Read("DocCinArmazem", "Documentos")

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' EmErro is what every LogTipo property returns unless its setting is the word sempre.
    ''' </summary>
    Enum EnumTipoLog As Integer
        EmErro = 0
        EmDebug = 1
    End Enum

    ReadOnly Property AppVersao() As String
        Get
            Return mAppVersion

        End Get
    End Property
    ReadOnly Property LogPercurso() As String
        Get
            ' Adds a trailing backslash only when one is missing, so a path such as C:\logs
            ' becomes C:\logs\ and C:\logs\ is left as is; an empty setting yields just \.
            Return IIf(Microsoft.VisualBasic.Right(mLogPercurso, 1) = "\", mLogPercurso, mLogPercurso & "\")

        End Get
    End Property

    ReadOnly Property LogTipo() As EnumTipoLog
        Get
            ' LCase makes the match case-insensitive, so Sempre or SEMPRE also select EmDebug;
            ' empty, Nothing or any other text gives EmErro.
            If LCase(mLogTipo) = "sempre" Then
                Return EnumTipoLog.EmDebug
            Else
                Return EnumTipoLog.EmErro
            End If

        End Get
    End Property

    ReadOnly Property LogTipoArtigos() As EnumTipoLog
        Get
            ' Same rule as LogTipo, applied to the articles setting.
            If LCase(mLogTipoArtigos) = "sempre" Then
                Return EnumTipoLog.EmDebug
            Else
                Return EnumTipoLog.EmErro
            End If

        End Get
    End Property


    ReadOnly Property LogTipoClientes() As EnumTipoLog
        Get
            ' Same rule as LogTipo, applied to the clients setting.
            If LCase(mLogTipoClientes) = "sempre" Then
                Return EnumTipoLog.EmDebug
            Else
                Return EnumTipoLog.EmErro
            End If

        End Get
    End Property


    ReadOnly Property DBModo() As String
        Get
            Return mDBModo
        End Get

    End Property

    ReadOnly Property DBUser() As String
        Get
            Return mDBUser

        End Get
    End Property

    ReadOnly Property DBPassword() As String
        Get
            ' Already decrypted during loading; empty when decryption raised a
            ' CryptographicException.
            Return mDBPassword

        End Get
    End Property

    ReadOnly Property DBBaseDados() As String
        Get
            Return mDBBaseDados

        End Get
    End Property

    ReadOnly Property DBServer() As String
        Get
            Return mDBServer

        End Get
    End Property

    ReadOnly Property DefaultArtigo() As String
        Get
            Return mArtigoDefault

        End Get
    End Property
    ReadOnly Property DefaultCliente() As String
        Get
            Return mClienteDefault

        End Get
    End Property
    ReadOnly Property DefaultFornecedor() As String
        Get
            Return mFornecedorDefault

        End Get
    End Property
    ReadOnly Property DefaultArtPortes() As String
        Get
            Return mArtPortes

        End Get
    End Property
    ''' <summary>
    ''' Backed by the value loaded under the key ApiPercursoNext.
    ''' </summary>
    ReadOnly Property ApiPercursoWin() As String
        Get
            Return mApiPercursoNextWin
        End Get
    End Property
    ReadOnly Property ApiPercursoLog() As String
        Get
            Return mApiPercursoLog
        End Get
    End Property
    ReadOnly Property ApiEmpresa() As String
        Get
            Return mApiEmpresa
        End Get
    End Property
    ReadOnly Property ApiUser() As String
        Get
            Return mApiUser
        End Get
    End Property
    ReadOnly Property ApiPassWord() As String
        Get
            ' Holds the decrypted value, or an empty string if decryption raised a
            ' CryptographicException; ApiPassWordAlt follows the same rule.
            Return mApiPassword
        End Get
    End Property
    ReadOnly Property ApiUserAlt() As String
        Get
            Return mApiUserAlt
        End Get
    End Property
    ReadOnly Property ApiPassWordAlt() As String
        Get
            Return mApiPasswordAlt
        End Get
    End Property
    ReadOnly Property DocEncTipoDoc() As String
        Get
            Return mDocEncTipoDoc
        End Get
    End Property
    ReadOnly Property DocEncSector() As String
        Get
            Return mDocEncSector
        End Get
    End Property
    ReadOnly Property DocEncSerie() As String
        Get
            Return mDocEncSerie
        End Get
    End Property
    ReadOnly Property DocEncArmazem() As String
        Get
            Return mDocEncArmazem
        End Get
    End Property
    ReadOnly Property DocEncFinaliza() As Boolean
        Get
            ' True only for "S" in any case. The INI path never sets this field, so it stays ""
            ' and returns False; an absent AppSettings key leaves it Nothing, which is False too.
            Return IIf(UCase(mDocEncFinaliza) = "S", True, False)
        End Get
    End Property
    ReadOnly Property DocEprTipoDoc() As String
        Get
            Return mDocEprTipoDoc
        End Get
    End Property
    ReadOnly Property DocEprSector() As String
        Get
            Return mDocEprSector
        End Get
    End Property
    ReadOnly Property DocEprSerie() As String
        Get
            Return mDocEprSerie
        End Get
    End Property
    ReadOnly Property DocEprArmazem() As String
        Get
            Return mDocEprArmazem
        End Get
    End Property
    ReadOnly Property DocCinTipoDoc() As String
        Get
            Return mDocCinTipoDoc
        End Get
    End Property
    ReadOnly Property DocCinSector() As String
        Get
            Return mDocCinSector
        End Get
    End Property
    ReadOnly Property DocCinSerie() As String
        Get
            Return mDocCinSerie
        End Get
    End Property
    ReadOnly Property DocCinArmazem() As String
        Get
            Return mDocCinArmazem
        End Get
    End Property
    ReadOnly Property DocModelName() As String
        Get
            Return mDocModelo
        End Get
    End Property
    ReadOnly Property DocModelPercurso() As String
        Get
            Return mDocModeloPerc
        End Get
    End Property
    ReadOnly Property DocOutPutPercurso() As String
        Get
            Return mDocDestPerc
        End Get
    End Property

    ''' <summary>
    ''' Builds the Esmifra object with the same argument that DesencriptaX uses.
    ''' </summary>
    Function EncriptaX(ByVal Valor As String) As String
        Dim oCripto As New Esmifra("aqueles")
        Return oCripto.EncryptData(Valor)
    End Function

    ''' <summary>
    ''' Result starts as String.Empty and changes only when DecryptData returns, so a
    ''' CryptographicException yields an empty string; any other exception type still reaches the
    ''' caller.
    ''' </summary>
    Function DesencriptaX(ByVal Valor As String) As String
        Dim Result As String = String.Empty
        Dim oCripto As Esmifra
        Try
            oCripto = New Esmifra("aqueles")
            Result = oCripto.DecryptData(Valor)
        Catch ex As System.Security.Cryptography.CryptographicException
        Finally

        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Lowers each character's code by 5 and then by 8, 13 in all, which undoes Encripta; for
    ''' example code 78 becomes 65. An empty input skips the loop and returns an empty string.
    ''' </summary>
    Function Desencripta(ByVal texto As String) As String
        Dim _caminho, Valor, sValor As String
        Dim _tamanho As Integer
        Dim I As Integer
        Dim resta As Double
        _caminho = ""
        Valor = ""
        sValor = ""
        _tamanho = 0
        I = 0
        resta = 0
        Valor = texto
        _tamanho = Len(texto)
        For I = 1 To _tamanho
            _caminho = Mid$(Valor, I, 1)
            ' Asc writes the code into the string variable as digit text, and the subtraction
            ' below turns it back into a number through Visual Basic's implicit conversion.
            _caminho = Asc(_caminho)
            _caminho = _caminho - 10 + 5
            _caminho = Chr(_caminho)

            _caminho = Asc(_caminho)
            _caminho = _caminho - 10 + 2
            _caminho = Chr(_caminho)

            sValor = sValor & _caminho
        Next
        Desencripta = sValor

    End Function

    ''' <summary>
    ''' Raises each character's code by 5 and then by 8, 13 in all, so a character with code 65
    ''' becomes code 78; Desencripta reverses it. An empty input returns an empty string.
    ''' </summary>
    Function Encripta(ByVal Valor As String) As String
        Dim _caminho, _altcaminho, DarkSoul As String
        Dim CI As Integer
        Dim _tamanho As Integer
        Dim I As Integer
        Dim resta As Double
        _caminho = ""
        DarkSoul = ""
        _altcaminho = ""
        CI = 0
        _tamanho = 0
        I = 0
        resta = 0
        _tamanho = Len(Valor)
        _caminho = Valor
        For CI = 1 To _tamanho

            _altcaminho = Mid$(_caminho, CI, 1)
            ' The same implicit string-number round trip as in Desencripta carries each code
            ' through the two shifts.
            _altcaminho = Asc(_altcaminho)

            _altcaminho = _altcaminho + 10 - 5
            _altcaminho = Chr(_altcaminho)

            _altcaminho = Asc(_altcaminho)

            _altcaminho = _altcaminho + 10 - 2
            _altcaminho = Chr(_altcaminho)

            DarkSoul = DarkSoul & _altcaminho
        Next CI
        Encripta = DarkSoul
    End Function

    Private Sub Log(ByVal sFile As String, ByVal sTxt As String)
        Using w As StreamWriter = File.AppendText("C:\dalviNoDorrotoSite\DORROTODEBUG.TXT")
            w.WriteLine(String.Format("{0} {1} :{2}", DateTime.Now.ToString("dd-MM-yyyy"), DateTime.Now.ToString("HH:mm:ss"), sTxt))
        End Using
    End Sub

End Class
