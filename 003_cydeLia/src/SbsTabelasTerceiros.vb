' Provides read and write operations over four lookup tables: shipping modes, payment means,
' client addresses filtered on TPTERC=2, and address types. All of them go through the shared
' SbsHlpDb helpers. The constructor must run first, because it copies connection settings from
' WsSettings into SbsHlpDb's shared fields and builds the logger from the resulting connection
' string, and every method depends on both. Each public method logs an INI entry and queries
' through a GenericQuery call with a SQL filter built from quote-escaped codes. It then maps rows
' into lorreTia entities, using a Copy...FromGCRowToEntity helper for every table except address
' types, and logs a FIM entry. Failures are not thrown to callers; they come back through Type,
' Erro and Message on the returned entity, list element or SbsResult. Writes first query for the
' key, so inserts refuse existing keys and updates and deletes refuse missing ones.
Imports lorreTia

Public Class SbsTabelasTerceiros
    Implements IDisposable

    ''' <summary>
    ''' Set only by Dispose(Boolean), and no other method in the class reads it, so calls made after
    ''' Dispose still run against the same settings and logger.
    ''' </summary>
    Dim disposed As Boolean = False
    ''' <summary>
    ''' Supplies the connection values in the constructor and is read again by every INI and FIM log
    ''' call to test LogTipo.
    ''' </summary>
    Private gl_Settings As WsSettings = Nothing
    ''' <summary>
    ''' Created once per instance in the constructor and shared by all methods for their INI, FIM
    ''' and error entries.
    ''' </summary>
    Private gl_Log As SbsLogger = Nothing

    ''' <summary>
    ''' The SbsHlpDb fields are assigned through the type name, so they are not per instance: each
    ''' new SbsTabelasTerceiros overwrites them with the current settings. They must be set before
    ''' DbSysBuildConnectionString is called, because the logger is built from the string that call
    ''' returns.
    ''' </summary>
    Public Sub New()
        ' Instanciar WsSettings para Ler as definiçoes do webconfig
        gl_Settings = New WsSettings()

        ' Inicializar classe de dados
        SbsHlpDb.mDbVersao = gl_Settings.DBModo
        SbsHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        SbsHlpDb.mDbPassword = gl_Settings.DBPassword
        SbsHlpDb.mDbServer = gl_Settings.DBServer
        SbsHlpDb.mDbUserId = gl_Settings.DBUser
        ' Ativar Log
        gl_Log = New SbsLogger(SbsHlpDb.DbSysBuildConnectionString(), gl_Settings.ApiEmpresa, "System")
    End Sub

#Region "Dispose"
    ''' <summary>
    ''' The disposing branch is empty, so the only effect is setting the flag; a second call finds
    ''' disposed True and returns at once.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
            End If

            Me.disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Tabela de Modos Expedicao"

    ''' <summary>
    ''' Empty filter and order arguments read every shipping mode in whatever order the query
    ''' returns. A row whose copy fails is still added, carrying its error, so on a good query the
    ''' count equals the row count. If the query or the loop throws, one error element is appended
    ''' after the rows already added. Callers must check Type on each element rather than treat a
    ''' non-empty list as success.
    ''' </summary>
    Public Function ModosExpedicaoGet() As List(Of lorreTia.SbsModosExpedicao)
        Dim result As New List(Of lorreTia.SbsModosExpedicao)
        ' The third argument is True only when LogTipo is EmDebug; the error entries in this class
        ' pass no such flag.
        gl_Log.WriteEntry("ModosExpedicaoGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim Lista As DataTable = SbsHlpDb.ModosExpedicaoGenericQuery("", "")
            For Each row As DataRow In Lista.Rows
                Dim modoexpedicao As New SbsModosExpedicao
                Dim obj_result As SbsResult = CopyModoExpedicaoFromGCRowToEntity(row, modoexpedicao)
                ' Copying the SbsResult fields onto the entity is the only way a partly filled row
                ' shows up as an error to the caller.
                If obj_result.Type <> EnumResultType.success Then
                    modoexpedicao.Type = obj_result.Type
                    modoexpedicao.Erro = obj_result.Erro
                    modoexpedicao.Message = obj_result.Message
                End If
                result.Add(modoexpedicao)
            Next
        Catch ex As Exception
            ' For example, if the query throws, the list holds exactly one element, with Type
            ' error, Erro set to the exception's HResult, and a message joining the exception text
            ' and any inner exception text with CRLF.
            Dim modoexpedicao As New SbsModosExpedicao
            modoexpedicao.Type = EnumResultType.error
            modoexpedicao.Message = "ModosExpedicaoGet Erro:: " + ex.Message
            modoexpedicao.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                modoexpedicao.Message = modoexpedicao.Message + vbCrLf + ex.InnerException.Message
            End If
            result.Add(modoexpedicao)
            gl_Log.WriteEntry(modoexpedicao.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("ModosExpedicaoGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        ' The list is created before the Try, so the caller always gets a list object, even after
        ' a failure.
        Return result
    End Function

    ''' <summary>
    ''' Looks up one shipping mode by code. A missing code and a failed query both come back as
    ''' an entity with Type error.
    ''' </summary>
    Public Function ModoExpedicaoGet(ByVal codigo As String) As lorreTia.SbsModosExpedicao
        Dim result As New SbsModosExpedicao
        gl_Log.WriteEntry("ModoExpedicaoGet INI " & codigo, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' Single quotes in the code are doubled before it goes into the literal, so A'B
            ' becomes CODIGO='A''B'. Only the first returned row is used, and the empty order
            ' argument leaves it to the query which row that is.
            Dim Lista As DataTable = SbsHlpDb.ModosExpedicaoGenericQuery("CODIGO='" + Replace(codigo, "'", "''") + "'", "")
            If Lista.Rows.Count > 0 Then
                Dim row As DataRow = Lista.Rows(0)
                Dim obj_result As SbsResult = CopyModoExpedicaoFromGCRowToEntity(row, result)
                If obj_result.Type <> EnumResultType.success Then
                    result.Type = obj_result.Type
                    result.Erro = obj_result.Erro
                    result.Message = obj_result.Message
                    ' A copy failure is logged here, while the not-found branch below writes no
                    ' log entry.
                    gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
                End If
            Else
                ' Erro is not set on this path, and the message quotes the code as the caller gave
                ' it, not the escaped form.
                result.Type = EnumResultType.error
                result.Message = "ModoExpedicaoGet Erro:: Codigo <" + codigo + "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "ModoExpedicaoGet Erro:: " + ex.Message
            result.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                result.Message = result.Message + vbCrLf + ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("ModoExpedicaoGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Fills the given entity in place and returns a separate SbsResult. Callers copy its Type,
    ''' Erro and Message onto the entity when it is not success.
    ''' </summary>
    Private Function CopyModoExpedicaoFromGCRowToEntity(ByVal row As DataRow, ByVal result As SbsModosExpedicao) As SbsResult
        Dim res As New SbsResult
        Try
            ' Type is set to success before any column is read. If a column read throws, the fields
            ' copied up to that point remain filled, and the caller then overwrites Type with
            ' the error.
            result.Type = EnumResultType.success
            result.Erro = 0
            result.Message = ""
            ' A column name that the table does not have makes the DataRow indexer throw, which
            ' sends control to the catch; the second NotNull argument is the fallback passed for
            ' each column.
            result.Codigo = SbsHlpDb.NotNull(row("CODIGO"), "")
            result.Descricao = SbsHlpDb.NotNull(row("DESCR"), "")
        Catch ex As Exception
            res.Type = EnumResultType.error
            res.Message = "CopyModoExpedicaoFromGCRowToEntity Erro:: " & ex.Message
            res.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                res.Message = res.Message + vbCrLf + ex.InnerException.Message
            End If
        End Try
        ' res is never touched on success, so callers rely on a new SbsResult reading as success.
        ' Otherwise every copied row would be flagged as an error. Insert, Update and Delete
        ' rely on this too.
        Return res
    End Function

#End Region

#Region "Tabela de Meios de Pagamento"

    ''' <summary>
    ''' Follows the same flow as ModosExpedicaoGet: every row becomes one SbsMeiosPagamento, copy
    ''' failures stay in the list as flagged elements, and a failing query yields a single error
    ''' element appended at the end.
    ''' </summary>
    Public Function MeiosPagamentoGet() As List(Of lorreTia.SbsMeiosPagamento)
        Dim result As New List(Of lorreTia.SbsMeiosPagamento)
        gl_Log.WriteEntry("MeiosPagamentoGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim Lista As DataTable = SbsHlpDb.MeiosPagamentoGenericQuery("", "")
            For Each row As DataRow In Lista.Rows
                Dim meiopag As New SbsMeiosPagamento
                Dim obj_result As SbsResult = CopyMeioPagamentoFromGCRowToEntity(row, meiopag)
                If obj_result.Type <> EnumResultType.success Then
                    meiopag.Type = obj_result.Type
                    meiopag.Erro = obj_result.Erro
                    meiopag.Message = obj_result.Message
                End If
                result.Add(meiopag)
            Next
        Catch ex As Exception
            Dim meiopag As New SbsMeiosPagamento
            meiopag.Type = EnumResultType.error
            meiopag.Message = "MeiosPagamentoGet Erro:: " + ex.Message
            meiopag.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                meiopag.Message = meiopag.Message + vbCrLf + ex.InnerException.Message
            End If
            result.Add(meiopag)
            gl_Log.WriteEntry(meiopag.Message, SbsLogger.LogEntryType.EntryError)
        End Try

        gl_Log.WriteEntry("MeiosPagamentoGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Looks up one payment means by code. A missing code returns an entity with Type error and the
    ''' code in the message, without Erro or a log entry; a failed query returns the exception
    ''' details and is logged. Unlike ModoExpedicaoGet, the INI entry does not include the code.
    ''' </summary>
    Public Function MeioPagamentoGet(ByVal codigo As String) As lorreTia.SbsMeiosPagamento
        Dim result As New SbsMeiosPagamento
        gl_Log.WriteEntry("MeioPagamentoGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' Quotes are doubled as in the shipping-mode lookup, and if several rows match, only
            ' Rows(0) is mapped.
            Dim Lista As DataTable = SbsHlpDb.MeiosPagamentoGenericQuery("CODIGO='" + Replace(codigo, "'", "''") + "'", "")
            If Lista.Rows.Count > 0 Then
                Dim row As DataRow = Lista.Rows(0)
                Dim obj_result As SbsResult = CopyMeioPagamentoFromGCRowToEntity(row, result)
                If obj_result.Type <> EnumResultType.success Then
                    result.Type = obj_result.Type
                    result.Erro = obj_result.Erro
                    result.Message = obj_result.Message
                    gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
                End If
            Else
                result.Type = EnumResultType.error
                result.Message = "MeioPagamentoGet Erro:: Codigo <" + codigo + "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "MeioPagamentoGet Erro:: " + ex.Message
            result.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                result.Message = result.Message + vbCrLf + ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("MeioPagamentoGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Resets Type, Erro and Message on the entity before reading columns, so an entity reused
    ''' after a failed copy does not keep the old error when this row maps cleanly. Each column read
    ''' passes NotNull a fallback: an empty string for text columns and 0 for numeric or flag
    ''' columns, except LANCBNC, whose fallback is 2. A read that throws stops the copy there:
    ''' earlier fields stay filled, later ones keep their previous values, and the error travels
    ''' back in res.
    ''' </summary>
    Private Function CopyMeioPagamentoFromGCRowToEntity(ByVal row As DataRow, ByVal result As SbsMeiosPagamento) As SbsResult
        Dim res As New SbsResult
        Try
            result.Type = EnumResultType.success
            result.Erro = 0
            result.Message = ""
            result.Codigo = SbsHlpDb.NotNull(row("CODIGO"), "")
            result.Descricao = SbsHlpDb.NotNull(row("DESCR"), "")
            result.BancoDestino = SbsHlpDb.NotNull(row("BNCDEST"), 0)
            result.Contravalor = SbsHlpDb.NotNull(row("CONTVLR"), 0)
            result.DespesasBancarias = SbsHlpDb.NotNull(row("DESPBNC"), 0)
            result.DocBancarioClientes = SbsHlpDb.NotNull(row("DOCBAN"), "")
            result.DocBancarioFornecedores = SbsHlpDb.NotNull(row("DOCBAF"), "")
            result.Juros = SbsHlpDb.NotNull(row("JUROS"), 0)
            result.ListaNegra = SbsHlpDb.NotNull(row("LISTANEGRA"), 0)
            result.ModeloImpressao1 = SbsHlpDb.NotNull(row("FMTIMP1"), "")
            result.ModeloImpressao2 = SbsHlpDb.NotNull(row("FMTIMP2"), "")
            result.ModeloImpressao3 = SbsHlpDb.NotNull(row("FMTIMP3"), "")
            result.ModeloImpressao4 = SbsHlpDb.NotNull(row("FMTIMP4"), "")
            result.TipoLancamento = SbsHlpDb.NotNull(row("LANCBNC"), 2)
            result.TipoSAFT = SbsHlpDb.NotNull(row("TIPOSAFT"), 0)
        Catch ex As Exception
            res.Type = EnumResultType.error
            res.Message = "CopyMeioPagamentoFromGCRowToEntity Erro:: " & ex.Message
            res.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                res.Message = res.Message + vbCrLf + ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

#End Region

#Region "Tabela de Moradas"

    ''' <summary>
    ''' Returns every address row with TPTERC=2 for the given third party. An unknown code gives an
    ''' empty list with no error element, unlike the single-row lookups, which flag a missing key.
    ''' The FIM entry reports result.Count, which includes an appended error element, so a failing
    ''' query logs Lidas -&gt;1.
    ''' </summary>
    Public Function MoradasClienteGet(ByVal CodCliente As String) As List(Of lorreTia.SbsMoradas)
        Dim result As New List(Of lorreTia.SbsMoradas)
        gl_Log.WriteEntry("MoradasClienteGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' TPTERC=2 is the same literal passed as the first argument to MoradasInsert,
            ' MoradasUpdate and MoradasDelete, so reads and writes here work on the same slice of
            ' the table.
            Dim Lista As DataTable = SbsHlpDb.MoradasGenericQuery("TPTERC=2 AND TERCEIRO='" + Replace(CodCliente, "'", "''") + "' ", "")
            For Each row As DataRow In Lista.Rows
                Dim morada As New SbsMoradas
                Dim obj_result As SbsResult = CopyMoradaFromGCRowToEntity(row, morada)
                If obj_result.Type <> EnumResultType.success Then
                    morada.Type = obj_result.Type
                    morada.Erro = obj_result.Erro
                    morada.Message = obj_result.Message
                End If
                result.Add(morada)
            Next
        Catch ex As Exception
            Dim morada As New SbsMoradas
            morada.Type = EnumResultType.error
            morada.Message = "MoradasClienteGet Erro:: " + ex.Message
            morada.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                morada.Message = morada.Message + vbCrLf + ex.InnerException.Message
            End If
            result.Add(morada)
            gl_Log.WriteEntry(morada.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("MoradasClienteGet FIM " + vbCrLf + "Lidas ->" + result.Count.ToString(), SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' The key is the pair TERCEIRO and CDMORADA within TPTERC=2, and each code is quote-escaped
    ''' separately. A missing pair returns Type error naming both codes, with no Erro and no log
    ''' entry; a copy failure or a query exception is logged.
    ''' </summary>
    Public Function MoradaClienteGet(ByVal CodCliente As String, ByVal CodMorada As String) As SbsMoradas
        Dim result As New SbsMoradas
        gl_Log.WriteEntry("MoradaClienteGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim Lista As DataTable = SbsHlpDb.MoradasGenericQuery("TPTERC=2 AND TERCEIRO='" + Replace(CodCliente, "'", "''") + "' AND CDMORADA='" + Replace(CodMorada, "'", "''") + "' ", "")
            If Lista.Rows.Count > 0 Then
                Dim row As DataRow = Lista.Rows(0)
                Dim obj_result As SbsResult = CopyMoradaFromGCRowToEntity(row, result)
                If obj_result.Type <> EnumResultType.success Then
                    result.Type = obj_result.Type
                    result.Erro = obj_result.Erro
                    result.Message = obj_result.Message
                    gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
                End If
            Else
                result.Type = EnumResultType.error
                result.Message = "MoradaClienteGet Erro:: Codigo Cliente <" + CodCliente + "> Codigo Morada <" + CodMorada + "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "MoradaClienteGet Erro:: " + ex.Message
            result.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                result.Message = result.Message + vbCrLf + ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("MoradaClienteGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Refuses to insert when the TERCEIRO/CDMORADA pair already exists. Returns an SbsResult
    ''' that stays success when the insert call does not throw.
    ''' </summary>
    Public Function MoradaClienteInsert(ByVal Morada As SbsMoradas) As SbsResult
        Dim result As New SbsResult
        gl_Log.WriteEntry("MoradaClienteInsert INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' Both key parts are read from the entity, so Terceiro and CodigoMorada must be set
            ' before the call. A Nothing Morada throws here and ends in the outer catch.
            Dim Lista As DataTable = SbsHlpDb.MoradasGenericQuery("TPTERC=2 AND TERCEIRO='" + Replace(Morada.Terceiro, "'", "''") + "' AND CDMORADA='" + Replace(Morada.CodigoMorada, "'", "''") + "' ", "")
            If Lista.Rows.Count > 0 Then
                ' A duplicate key sets only Type and Message; Erro is left unset and nothing is
                ' logged.
                result.Type = EnumResultType.error
                result.Message = "MoradaClienteInsert Erro:: Codigo Cliente <" + Morada.Terceiro + "> Codigo Morada <" + Morada.CodigoMorada + "> já existe."
            Else
                ' The inner Try covers only the insert, and the outer catch covers the existence
                ' query. Both use the same message prefix and both log, so only the exception text
                ' tells the two failures apart.
                Try
                    ' Morada.TipoTerceiro is not passed; the literal 2 is used instead, matching
                    ' the filter above.
                    SbsHlpDb.MoradasInsert(2, Morada.Terceiro, Morada.TipoMorada, Morada.Contato, Morada.Morada, Morada.Localidade, Morada.CodPostal, Morada.Telefone, Morada.Fax, Morada.Telex, Morada.Pais, Morada.Descricao, Morada.CodigoMorada, Morada.CodigoEAN, Morada.Morada2)
                Catch ex As Exception
                    result.Type = EnumResultType.error
                    result.Message = "MoradaClienteInsert Erro:: " & ex.Message
                    result.Erro = ex.HResult
                    If Not IsNothing(ex.InnerException) Then
                        result.Message = result.Message + vbCrLf + ex.InnerException.Message
                    End If
                    gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
                End Try
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "MoradaClienteInsert Erro:: " & ex.Message
            result.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                result.Message = result.Message + vbCrLf + ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("MoradaClienteInsert FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Mirrors MoradaClienteInsert with the check inverted: the update runs only when the
    ''' TERCEIRO/CDMORADA pair already exists, and a missing pair returns Type error with no Erro
    ''' and no log entry. Terceiro and CodigoMorada serve both as the lookup key and as arguments to
    ''' MoradasUpdate, and every other field of Morada is sent as it stands. A field the caller
    ''' leaves unset is therefore passed along unset.
    ''' </summary>
    Public Function MoradaClienteUpdate(ByVal Morada As SbsMoradas) As SbsResult
        Dim result As New SbsResult
        gl_Log.WriteEntry("MoradaClienteUpdate INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim Lista As DataTable = SbsHlpDb.MoradasGenericQuery("TPTERC=2 AND TERCEIRO='" + Replace(Morada.Terceiro, "'", "''") + "' AND CDMORADA='" + Replace(Morada.CodigoMorada, "'", "''") + "' ", "")
            If Lista.Rows.Count > 0 Then
                Try
                    ' As with the insert, TipoTerceiro is not used; the literal 2 takes its place.
                    SbsHlpDb.MoradasUpdate(2, Morada.Terceiro, Morada.TipoMorada, Morada.Contato, Morada.Morada, Morada.Localidade, Morada.CodPostal, Morada.Telefone, Morada.Fax, Morada.Telex, Morada.Pais, Morada.Descricao, Morada.CodigoMorada, Morada.CodigoEAN, Morada.Morada2)
                Catch ex As Exception
                    result.Type = EnumResultType.error
                    result.Message = "MoradaClienteUpdate Erro:: " & ex.Message
                    result.Erro = ex.HResult
                    If Not IsNothing(ex.InnerException) Then
                        result.Message = result.Message + vbCrLf + ex.InnerException.Message
                    End If
                    gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
                End Try
            Else
                result.Type = EnumResultType.error
                result.Message = "MoradaClienteUpdate Erro:: Codigo Cliente <" + Morada.Terceiro + "> Codigo Morada <" + Morada.CodigoMorada + "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "MoradaClienteUpdate Erro:: " & ex.Message
            result.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                result.Message = result.Message + vbCrLf + ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("MoradaClienteUpdate FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Deletes only when the pair exists. A missing pair returns error without logging.
    ''' </summary>
    Public Function MoradaClienteDelete(ByVal CodCliente As String, ByVal CodMorada As String) As SbsResult
        Dim result As New SbsResult
        gl_Log.WriteEntry("MoradaClienteDelete INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' The lookup escapes quotes, but MoradasDelete receives CodCliente and CodMorada
            ' unchanged, so any quoting in that call is handled inside SbsHlpDb.
            Dim Lista As DataTable = SbsHlpDb.MoradasGenericQuery("TPTERC=2 AND TERCEIRO='" + Replace(CodCliente, "'", "''") + "' AND CDMORADA='" + Replace(CodMorada, "'", "''") + "' ", "")
            If Lista.Rows.Count > 0 Then
                Try
                    SbsHlpDb.MoradasDelete(2, CodCliente, CodMorada)
                Catch ex As Exception
                    result.Type = EnumResultType.error
                    result.Message = "MoradaClienteDelete Erro:: " & ex.Message
                    result.Erro = ex.HResult
                    If Not IsNothing(ex.InnerException) Then
                        result.Message = result.Message + vbCrLf + ex.InnerException.Message
                    End If
                    gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
                End Try
            Else
                result.Type = EnumResultType.error
                result.Message = "MoradaClienteDelete Erro:: Codigo Cliente <" + CodCliente + "> Codigo Morada <" + CodMorada + "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "MoradaClienteDelete Erro:: " & ex.Message
            result.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                result.Message = result.Message + vbCrLf + ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("MoradaClienteDelete FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Maps fifteen columns in the order written and, like the other copy helpers, resets Type,
    ''' Erro and Message first and reports failures through the returned SbsResult. Text columns are
    ''' given empty-string fallbacks, while TPTERC is given 2, the value every address query here
    ''' filters on.
    ''' </summary>
    Private Function CopyMoradaFromGCRowToEntity(ByVal row As DataRow, ByVal result As SbsMoradas) As SbsResult
        Dim res As New SbsResult
        Try
            result.Type = EnumResultType.success
            result.Erro = 0
            result.Message = ""
            result.CodigoEAN = SbsHlpDb.NotNull(row("CODEAN"), "")
            result.CodigoMorada = SbsHlpDb.NotNull(row("CDMORADA"), "")
            result.CodPostal = SbsHlpDb.NotNull(row("CDPOSTAL"), "")
            result.Contato = SbsHlpDb.NotNull(row("CONTACTO"), "")
            result.Descricao = SbsHlpDb.NotNull(row("DESCR"), "")
            result.Fax = SbsHlpDb.NotNull(row("FAX"), "")
            result.Localidade = SbsHlpDb.NotNull(row("LOCAL"), "")
            result.Morada = SbsHlpDb.NotNull(row("MORADA"), "")
            result.Morada2 = SbsHlpDb.NotNull(row("MORADA2"), "")
            ' The column name contains an accented character; a table that lacks this exact name
            ' makes this read throw, which flags every address row as an error.
            result.Pais = SbsHlpDb.NotNull(row("PAÍS"), "")
            result.Telefone = SbsHlpDb.NotNull(row("TELEF"), "")
            result.Telex = SbsHlpDb.NotNull(row("TELEX"), "")
            result.Terceiro = SbsHlpDb.NotNull(row("TERCEIRO"), "")
            result.TipoMorada = SbsHlpDb.NotNull(row("TPMORADA"), "")
            result.TipoTerceiro = SbsHlpDb.NotNull(row("TPTERC"), 2)
        Catch ex As Exception
            res.Type = EnumResultType.error
            res.Message = "CopyMoradaFromGCRowToEntity Erro:: " & ex.Message
            res.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                res.Message = res.Message + vbCrLf + ex.InnerException.Message
            End If
        End Try
        Return res
    End Function

#End Region

#Region "Tabela de Tipo de Moradas"

    ''' <summary>
    ''' Unlike the other list methods, rows are ordered by CODIGO and mapped inline without a copy
    ''' helper, so Type, Erro and Message of each element are never set on success and keep the
    ''' entity's defaults. A column read that throws is not caught per row but jumps to the outer
    ''' catch. For rows A, B and C where reading C fails, the list holds A, B and one error element,
    ''' and C is dropped.
    ''' </summary>
    Public Function TiposMoradaGet() As List(Of lorreTia.SbsTipoMorada)
        Dim result As New List(Of lorreTia.SbsTipoMorada)
        gl_Log.WriteEntry("TiposMoradaGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim Lista As DataTable = SbsHlpDb.TiposMoradaGenericQuery("", "CODIGO")
            For Each row As DataRow In Lista.Rows
                Dim tipomorada As New SbsTipoMorada
                tipomorada.Codigo = SbsHlpDb.NotNull(row("CODIGO"), "")
                ' Address types read their description from DESCRICA, while the shipping-mode,
                ' payment and address mappings use DESCR.
                tipomorada.Descricao = SbsHlpDb.NotNull(row("DESCRICA"), "")
                result.Add(tipomorada)
            Next
        Catch ex As Exception
            Dim tipomorada As New SbsTipoMorada
            tipomorada.Type = EnumResultType.error
            tipomorada.Message = "TiposMoradaGet Erro:: " + ex.Message
            tipomorada.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                tipomorada.Message = tipomorada.Message + vbCrLf + ex.InnerException.Message
            End If
            result.Add(tipomorada)
            gl_Log.WriteEntry(tipomorada.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("TiposMoradaGet FIM " + vbCrLf + "Lidas ->" + result.Count.ToString(), SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Applies the TiposMoradaGet mapping to one code. If a read throws after Codigo has been
    ''' assigned, Codigo stays filled on an entity whose Type is error. A missing code sets Type
    ''' error with no Erro and no log entry.
    ''' </summary>
    Public Function TipoMoradaGet(ByVal Codigo As String) As SbsTipoMorada
        Dim result As New SbsTipoMorada
        gl_Log.WriteEntry("TipoMoradaGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim Lista As DataTable = SbsHlpDb.TiposMoradaGenericQuery("CODIGO='" + Replace(Codigo, "'", "''") + "' ", "")
            If Lista.Rows.Count > 0 Then
                Dim row As DataRow = Lista.Rows(0)
                result.Codigo = SbsHlpDb.NotNull(row("CODIGO"), "")
                result.Descricao = SbsHlpDb.NotNull(row("DESCRICA"), "")
            Else
                result.Type = EnumResultType.error
                result.Message = "TipoMoradaGet Erro:: Tipo de morada <" + Codigo + "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "TipoMoradaGet Erro:: " + ex.Message
            result.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                result.Message = result.Message + vbCrLf + ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("TipoMoradaGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Queries for the code first: an existing code returns Type error without Erro or a log entry;
    ''' otherwise TiposMoradaInsert runs inside its own Try, so its failure is logged with the
    ''' exception details. A Nothing tipomorada throws while the filter is built and is reported by
    ''' the outer catch.
    ''' </summary>
    Public Function TipoMoradaInsert(ByVal tipomorada As SbsTipoMorada) As SbsResult
        Dim result As New SbsResult
        gl_Log.WriteEntry("TipoMoradaInsert INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim Lista As DataTable = SbsHlpDb.TiposMoradaGenericQuery("CODIGO='" + Replace(tipomorada.Codigo, "'", "''") + "' ", "")
            If Lista.Rows.Count > 0 Then
                result.Type = EnumResultType.error
                result.Message = "TipoMoradaInsert Erro:: Tipo de morada <" + tipomorada.Codigo + "> já existe."
            Else
                Try
                    SbsHlpDb.TiposMoradaInsert(tipomorada.Codigo, tipomorada.Descricao)
                Catch ex As Exception
                    result.Type = EnumResultType.error
                    result.Message = "TipoMoradaInsert Erro:: " & ex.Message
                    result.Erro = ex.HResult
                    If Not IsNothing(ex.InnerException) Then
                        result.Message = result.Message + vbCrLf + ex.InnerException.Message
                    End If
                    gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
                End Try
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "TipoMoradaInsert Erro:: " & ex.Message
            result.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                result.Message = result.Message + vbCrLf + ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("TipoMoradaInsert FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Changes only the description of an existing code. A missing code returns error
    ''' without logging.
    ''' </summary>
    Public Function TipoMoradaUpdate(ByVal tipomorada As SbsTipoMorada) As SbsResult
        Dim result As New SbsResult
        gl_Log.WriteEntry("TipoMoradaUpdate INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim Lista As DataTable = SbsHlpDb.TiposMoradaGenericQuery("CODIGO='" + Replace(tipomorada.Codigo, "'", "''") + "' ", "")
            If Lista.Rows.Count > 0 Then
                Try
                    SbsHlpDb.TiposMoradaUpdate(tipomorada.Codigo, tipomorada.Descricao)
                Catch ex As Exception
                    result.Type = EnumResultType.error
                    result.Message = "TipoMoradaUpdate Erro:: " & ex.Message
                    result.Erro = ex.HResult
                    If Not IsNothing(ex.InnerException) Then
                        result.Message = result.Message + vbCrLf + ex.InnerException.Message
                    End If
                    gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
                End Try
            Else
                result.Type = EnumResultType.error
                result.Message = "TipoMoradaUpdate Erro:: Tipo de morada <" + tipomorada.Codigo + "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "TipoMoradaUpdate Erro:: " & ex.Message
            result.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                result.Message = result.Message + vbCrLf + ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("TipoMoradaUpdate FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Deletes by code only after a query confirms the code exists; a missing code returns Type
    ''' error with no Erro and no log entry. As with address deletion, the escaped code is used only
    ''' in the filter, and TiposMoradaDelete receives Codigo unchanged.
    ''' </summary>
    Public Function TipoMoradaDelete(ByVal Codigo As String) As SbsResult
        Dim result As New SbsResult
        gl_Log.WriteEntry("TipoMoradaDelete INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim Lista As DataTable = SbsHlpDb.TiposMoradaGenericQuery("CODIGO='" + Replace(Codigo, "'", "''") + "' ", "")
            If Lista.Rows.Count > 0 Then
                Try
                    SbsHlpDb.TiposMoradaDelete(Codigo)
                Catch ex As Exception
                    result.Type = EnumResultType.error
                    result.Message = "TipoMoradaDelete Erro:: " & ex.Message
                    result.Erro = ex.HResult
                    If Not IsNothing(ex.InnerException) Then
                        result.Message = result.Message + vbCrLf + ex.InnerException.Message
                    End If
                    gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
                End Try
            Else
                result.Type = EnumResultType.error
                result.Message = "TipoMoradaDelete Erro:: Tipo de morada <" + Codigo + "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "TipoMoradaDelete Erro:: " & ex.Message
            result.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then
                result.Message = result.Message + vbCrLf + ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError)
        End Try
        gl_Log.WriteEntry("TipoMoradaDelete FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

#End Region

End Class
