' Stores application log messages in a SQL Server log table, keeps it bounded by moving old rows
' into an archive table, and can also append plain lines to a text file. The constructor does the
' housekeeping: it creates either table if absent, moves the 5000 lowest Ids to the archive once
' the log holds more than 60000 rows, archives rows older than 30 days, and deletes archive rows
' older than 90 days. Every WriteEntry overload ends in the three-argument one that inserts the
' row. The read methods share one filter scheme: an empty Origem and an identificador of -1 each
' mean "no filter", and the filters present are joined with AND. Moving rows always copies first
' and then deletes only log rows whose Id already stands in the archive, which works because
' archive Ids are plain copies of the log's identity values.
Imports System.IO

''' <summary>
''' Writes and reads entries in velvovo_SysLog and its archive velvovo_SysLogHist. Each method
''' opens and closes its own connection, so an instance holds only the connection string, source
''' and user.
''' </summary>
Public Class SbsLogger
    ''' <summary>
    ''' Values are stored as-is in the smallint Tipo column, so they must stay in step with the CASE
    ''' in ReadEntrys and ReadEntrysByDate (1, 2, 4) and with the Tipo = 1 test in ExistEntryErrors.
    ''' </summary>
    Enum LogEntryType
        EntryError = 1          'An error event. This indicates a significant problem such as loss of data or loss of functionality.
        EntryInformation = 4    'An information event. This indicates a significant, successful operation.
        EntryWarning = 2        'A warning event. This indicates a problem that is not immediately significant
        'though it may be signs of a problem in the near future.
    End Enum

    ''' <summary>
    ''' Checked only in the constructor: at 60001 rows the block move of LogEntrysBlock leaves
    ''' 55001, before the 30-day cleanup removes more.
    ''' </summary>
    Private Const LogEntrysMax As Integer = 60000
    Private Const LogEntrysBlock As Integer = 5000

    ''' <summary>
    ''' Set once in the constructor; Origem and Utilizador are stamped on every inserted row, and
    ''' Nothing is stored as an empty string.
    ''' </summary>
    Private mConnstr As String
    Private mOrigem As String
    Private mUtilizador As String

    ''' <summary>
    ''' These constants are used only for the existence check, the table creation and TableClean's
    ''' branch; the SQL text elsewhere spells the table names out, so renaming a table means editing
    ''' those strings too.
    ''' </summary>
    Private Const mLogName As String = "velvovo_SysLog"
    Private Const mHisName As String = "velvovo_SysLogHist"

    ''' <summary>
    ''' Order matters: both tables must exist before NumEntrys counts rows and before any INSERT ...
    ''' SELECT into the archive. NumEntrys rethrows, so an unreachable database makes construction
    ''' fail here, while the table and cleanup steps swallow their own errors.
    ''' </summary>
    Public Sub New(connectionstring As String, origem As String, utilizador As String)
        mConnstr = connectionstring
        mOrigem = origem
        mUtilizador = utilizador

        ' TableExists also returns False when its query fails, in which case a create is attempted
        ' and any error from it is ignored.
        If Not TableExists(mLogName) Then
            TableCreate(mLogName)
        End If
        If Not TableExists(mHisName) Then
            TableCreate(mHisName)
        End If

        ' The size-based move runs before the date-based one, so the log is trimmed to at most
        ' about 55000 rows even when all entries are recent.
        If NumEntrys() > LogEntrysMax Then MoveTopEntrysToHist(LogEntrysBlock)

        CleanEntrysOlderThan(30) 'elimina logs com mais de 30 dias
        ' Archived rows keep their DataCriacao, so an entry archived at 30 days spends about 60
        ' more days in the archive before this delete removes it.
        CleanEntrysHistOlderThan(90)  'elimina logs historico com mais de 90 dias, para evittar tabela de hist crescer demais...

    End Sub

    ''' <summary>
    ''' Overloads without a type or identifier default to EntryInformation and identifier 1; those
    ''' taking escreve write nothing when it is False.
    ''' </summary>
    Public Sub WriteEntry(ByVal message As String)
        WriteEntry(message, LogEntryType.EntryInformation, 1)
    End Sub
    Public Sub WriteEntry(ByVal message As String, ByVal escreve As Boolean)
        If (escreve) Then WriteEntry(message, LogEntryType.EntryInformation, 1)
    End Sub
    Public Sub WriteEntry(ByVal message As String, ByVal tipo As LogEntryType)
        WriteEntry(message, tipo, 1)
    End Sub
    Public Sub WriteEntry(ByVal message As String, ByVal tipo As LogEntryType, escreve As Boolean)
        If (escreve) Then WriteEntry(message, tipo, 1)
    End Sub
    ''' <summary>
    ''' Tipo and identificador are concatenated into the SQL as numbers, so EntryWarning becomes
    ''' ",2"; the date comes from the client clock, not the server. Any failure is swallowed,
    ''' including a message longer than the 4000-character Mensagem column or an identificador
    ''' outside the int range of the Identificador column, so such entries are silently lost.
    ''' </summary>
    Public Sub WriteEntry(ByVal message As String, ByVal tipo As LogEntryType, ByVal identificador As Long)

        Dim sSql As String = String.Empty

        sSql &= "INSERT INTO [velvovo_SysLog] " + vbCrLf
        sSql &= "     ( " + vbCrLf
        sSql &= "          [DataCriacao] " + vbCrLf
        sSql &= "         ,[Tipo] " + vbCrLf
        sSql &= "         ,[Mensagem] " + vbCrLf
        sSql &= "         ,[Identificador] " + vbCrLf
        sSql &= "         ,[Origem] " + vbCrLf
        sSql &= "         ,[Utilizador] " + vbCrLf
        sSql &= "     ) " + vbCrLf
        sSql &= "VALUES " + vbCrLf
        sSql &= "     ( " + vbCrLf
        sSql &= "          @DataCriacao " + vbCrLf
        sSql &= "         ," & tipo & "  " + vbCrLf
        sSql &= "         ,@Mensagem  " + vbCrLf
        sSql &= "         ," & identificador & "  " + vbCrLf
        sSql &= "         ,@Origem  " + vbCrLf
        sSql &= "         ,@Utilizador  " + vbCrLf
        sSql &= "     )  " + vbCrLf

        Try
            Using cn As New SqlClient.SqlConnection(mConnstr)
                Using cmd As New SqlClient.SqlCommand(sSql)
                    cmd.Parameters.AddWithValue("@DataCriacao", Date.Now)
                    ' Apostrophes are stripped before storing, so "can't open" is saved as "cant
                    ' open".
                    cmd.Parameters.AddWithValue("@Mensagem", If(Replace(message, "'", ""), ""))
                    cmd.Parameters.AddWithValue("@Origem", If(mOrigem, ""))
                    cmd.Parameters.AddWithValue("@Utilizador", If(mUtilizador, ""))
                    cmd.Connection = cn
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using
        Catch ex As Exception
            'se falhar, nao interessa, nao queremos bloquear o processamento
        End Try
    End Sub

    ''' <summary>
    ''' Behaves exactly like the four-argument WriteEntry overload below; both skip the insert when
    ''' escreve is False.
    ''' </summary>
    Public Sub WriteEntryEx(ByVal message As String, ByVal tipo As LogEntryType, ByVal identificador As Long, escreve As Boolean)
        If (escreve) Then
            WriteEntry(message, tipo, identificador)
        End If
    End Sub

    Public Sub WriteEntry(ByVal message As String, ByVal tipo As LogEntryType, ByVal identificador As Long, escreve As Boolean)
        If (escreve) Then
            WriteEntry(message, tipo, identificador)
        End If
    End Sub

    ''' <summary>
    ''' Looks only in the live log table, so an entry already moved to the archive is not found. The
    ''' Id is passed as a parameter.
    ''' </summary>
    Public Function ReadEntryById(Id As Long) As lorreTia.LogEntry
        Dim outEntry As lorreTia.LogEntry = Nothing
        Dim dTable As New DataTable
        Dim sSql As String = "SELECT [Id], [DataCriacao], [Tipo], [Mensagem], [Identificador], [Origem], [Utilizador] FROM velvovo_SysLog WHERE [Id]=@Id "

        ' Nothing when no entry has that Id, or when the query fails.
        Try
            Using cn As New SqlClient.SqlConnection(mConnstr)
                cn.Open()
                Using adapt As New SqlClient.SqlDataAdapter(sSql, cn)
                    adapt.SelectCommand.Parameters.AddWithValue("@Id", Id)
                    adapt.Fill(dTable)
                End Using
            End Using
            If dTable.Rows.Count > 0 Then
                outEntry = New lorreTia.LogEntry
                outEntry.Id = dTable.Rows(0)("Id")
                outEntry.DataCriacao = dTable.Rows(0)("DataCriacao")
                outEntry.Tipo = dTable.Rows(0)("Tipo")
                outEntry.Message = dTable.Rows(0)("Mensagem")
                outEntry.Identificador = dTable.Rows(0)("Identificador")
                outEntry.Origem = dTable.Rows(0)("Origem")
                outEntry.Utilizador = dTable.Rows(0)("Utilizador")
            End If
        Catch ex As Exception
            'se falhar, nao interessa, devolve Nothing
        End Try

        Return outEntry
    End Function

    ''' <summary>
    ''' Returns the matching row with the highest Id, i.e. the most recently inserted. The result is
    ''' never Nothing. For example Origem "" and identificador 7 give "WHERE [Identificador]=7", and
    ''' "" with -1 gives no WHERE at all.
    ''' </summary>
    Public Function ReadEntryLast(Origem As String, identificador As Long) As lorreTia.LogEntry
        Dim outEntry As New lorreTia.LogEntry

        Dim sSql As String = String.Empty
        Dim sWOrg As String = String.Empty
        Dim sWIden As String = String.Empty

        Dim sWhere As String = String.Empty
        Dim dTable As DataTable = Nothing

        If Origem <> "" Then sWOrg = "[Origem]=@Origem "
        If identificador <> -1 Then sWIden = "[Identificador]=" & identificador & " "

        ' The four branches cover every combination of the two optional filters, so sWhere is
        ' empty only when both are absent.
        If sWOrg = "" And sWIden = "" Then
            sWhere = String.Empty
        ElseIf sWOrg <> "" And sWIden <> "" Then
            sWhere = "WHERE   " & sWOrg & " AND " & sWIden
        ElseIf sWOrg <> "" And sWIden = "" Then
            sWhere = "WHERE   " & sWOrg
        ElseIf sWOrg = "" And sWIden <> "" Then
            sWhere = "WHERE   " & sWIden
        End If

        sSql &= "SELECT TOP 1  [Id], [DataCriacao], [Tipo], [Mensagem], [Identificador], [Origem], [Utilizador]  " + vbCrLf
        sSql &= "FROM     velvovo_SysLog  " + vbCrLf
        sSql &= sWhere & vbCrLf
        sSql &= "ORDER BY [Id] DESC  " + vbCrLf

        Try
            dTable = New DataTable
            Using cn As New SqlClient.SqlConnection(mConnstr)
                cn.Open()
                Using adapt As New SqlClient.SqlDataAdapter(sSql, cn)
                    If Origem <> "" Then adapt.SelectCommand.Parameters.AddWithValue("@Origem", Origem)
                    adapt.Fill(dTable)
                End Using
                cn.Close()
                ' Id = -1 marks that no entry matched. A failed query is rethrown.
                If dTable.Rows.Count = 0 Then
                    outEntry.Id = -1
                Else
                    outEntry.Id = dTable.Rows(0)("Id")
                    outEntry.DataCriacao = dTable.Rows(0)("DataCriacao")
                    outEntry.Tipo = dTable.Rows(0)("Tipo")
                    outEntry.Message = dTable.Rows(0)("Mensagem")
                    outEntry.Identificador = dTable.Rows(0)("Identificador")
                    outEntry.Origem = dTable.Rows(0)("Origem")
                    ' Utilizador is the one nullable column.
                    outEntry.Utilizador = SbsHlpDb.NotNull(dTable.Rows(0)("Utilizador"), Nothing)
                End If
            End Using
        Catch ex As Exception
            Throw ex
        End Try

        Return outEntry
    End Function

    ''' <summary>
    ''' True when at least one error row (Tipo = 1) has an Id above from, optionally limited to one
    ''' Origem. Passing an Id read earlier therefore asks whether any error was logged after it;
    ''' from = 0 with Origem "" gives "WHERE [Id] &gt;0 AND Tipo = 1". Query errors are rethrown.
    ''' </summary>
    Public Function ExistEntryErrors(from As Long, Origem As String) As Boolean
        Dim retval As Boolean = False
        Dim sSql As String = String.Empty
        Dim sWOrg As String = String.Empty
        Dim sWId As String = String.Empty
        Dim sWhere As String = String.Empty
        Dim dTable As DataTable = Nothing

        If Origem <> "" Then sWOrg = "[Origem]=@Origem "
        ' The Id condition is always present, so the WHERE always holds an Id bound and the Tipo
        ' test.
        sWId = "[Id] >" & from & " "
        If sWOrg = "" And sWId = "" Then
            sWhere = "WHERE Tipo = 1 "
        ElseIf sWOrg <> "" And sWId <> "" Then
            sWhere = "WHERE   " & sWOrg & " AND " & sWId & " AND Tipo = 1 "
        ElseIf sWOrg <> "" And sWId = "" Then
            sWhere = "WHERE   " & sWOrg & " AND Tipo = 1 "
        ElseIf sWOrg = "" And sWId <> "" Then
            sWhere = "WHERE   " & sWId & " AND Tipo = 1 "
        End If

        sSql &= "SELECT	COUNT([Id])  " + vbCrLf
        sSql &= "FROM     velvovo_SysLog  " + vbCrLf
        sSql &= sWhere & vbCrLf

        Try
            dTable = New DataTable
            Using cn As New SqlClient.SqlConnection(mConnstr)
                cn.Open()
                Using adapt As New SqlClient.SqlDataAdapter(sSql, cn)
                    If Origem <> "" Then adapt.SelectCommand.Parameters.AddWithValue("@Origem", Origem)
                    adapt.Fill(dTable)
                End Using
                cn.Close()
            End Using
            ' COUNT always yields one row; the zero-row test only guards the CInt read.
            If dTable.Rows.Count = 0 OrElse CInt(dTable.Rows(0)(0)) = 0 Then
                retval = False
            Else
                retval = True
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Counts the live log table only. Unlike the read methods it rethrows query errors, which the
    ''' constructor relies on.
    ''' </summary>
    Public Function NumEntrys() As Integer
        Dim retval As Integer = -1

        Dim sSql As String = String.Empty

        sSql &= "SELECT	COUNT(0) AS NUM " + vbCrLf
        sSql &= "FROM     velvovo_SysLog  " + vbCrLf

        Try
            Dim dTable As New DataTable
            Using cn As New SqlClient.SqlConnection(mConnstr)
                cn.Open()
                Using adapt As New SqlClient.SqlDataAdapter(sSql, cn)
                    adapt.Fill(dTable)
                End Using
                cn.Close()
                If dTable.Rows.Count > 0 Then
                    Dim row As DataRow = dTable.Rows(0)
                    retval = SbsHlpDb.NotNull(row("NUM"), 0)
                Else
                    retval = 0
                End If
            End Using
        Catch ex As Exception
            Throw ex
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Returns rows with Id above from, ascending by Id, with the same optional Origem and
    ''' identifier filters as ReadEntryLast. For example from 100 and MaxElementos 50 give the 50
    ''' lowest Ids from 101 upward. Errors are swallowed and the DataTable created at the start of
    ''' the Try is returned as it stands.
    ''' </summary>
    Public Function ReadEntrys(from As Long, Origem As String, identificador As Long, MaxElementos As Integer) As DataTable
        Dim dTable As DataTable = Nothing

        Dim sSql As String = String.Empty
        Dim [sTop] As String = String.Empty
        Dim sWOrg As String = String.Empty
        Dim sWIden As String = String.Empty
        Dim sWid As String = String.Empty
        Dim sWhere As String = String.Empty

        sWid = "[Id] >" & from & " "

        If Origem <> "" Then sWOrg = "[Origem]=@Origem "
        If identificador <> -1 Then sWIden = "[Identificador]=" & identificador & " "

        If sWOrg = "" And sWIden = "" Then
            sWhere = "WHERE   " & sWid
        ElseIf sWOrg <> "" And sWIden <> "" Then
            sWhere = "WHERE   " & sWOrg & " AND " & sWIden & " AND " & sWid
        ElseIf sWOrg <> "" And sWIden = "" Then
            sWhere = "WHERE   " & sWOrg & " AND " & sWid
        ElseIf sWOrg = "" And sWIden <> "" Then
            sWhere = "WHERE   " & sWIden & " AND " & sWid
        End If

        ' Zero or a negative MaxElementos drops the TOP clause and returns every matching row.
        If MaxElementos <= 0 Then
            sSql &= "SELECT	  " + vbCrLf
        Else
            sSql &= "SELECT	TOP(" & MaxElementos & ") " + vbCrLf
        End If

        ' TipoDescr is computed for display; a Tipo other than 1, 2 or 4 gives NULL there.
        sSql &= "         [Id], [DataCriacao], [Tipo], CASE WHEN Tipo=1 THEN 'Erro' WHEN Tipo=4 THEN 'Informação' WHEN Tipo=2 THEN 'Aviso' END TipoDescr, [Mensagem], [identificador], [Origem], [Utilizador]  " + vbCrLf
        sSql &= "FROM     velvovo_SysLog  " + vbCrLf
        sSql &= sWhere & vbCrLf
        sSql &= "ORDER BY Id   " + vbCrLf

        Try
            dTable = New DataTable
            Using cn As New SqlClient.SqlConnection(mConnstr)
                cn.Open()
                Using adapt As New SqlClient.SqlDataAdapter(sSql, cn)
                    If Origem <> "" Then adapt.SelectCommand.Parameters.AddWithValue("@Origem", Origem)
                    adapt.Fill(dTable)
                End Using
                cn.Close()
            End Using
        Catch ex As Exception

        End Try

        Return dTable
    End Function

    ''' <summary>
    ''' Only the day of from is used: the filter keeps rows created strictly after midnight at the
    ''' start of that day, so a from at 15:30 still returns entries from earlier that same day. Rows
    ''' are ordered by creation time, and errors are swallowed as in ReadEntrys.
    ''' </summary>
    Public Function ReadEntrysByDate(from As Date, Origem As String, identificador As Long, MaxElementos As Integer) As DataTable
        Dim dTable As DataTable = Nothing

        Dim sSql As String = String.Empty
        Dim [sTop] As String = String.Empty
        Dim sWOrg As String = String.Empty
        Dim sWIden As String = String.Empty
        Dim sWDate As String = String.Empty
        Dim sWhere As String = String.Empty

        ' The date is written into the SQL as a literal in yyyy-MM-dd form, which CONVERT with
        ' style 102 reads as year, month, day.
        sWDate = "[DataCriacao] >  CONVERT(DATETIME, '" & from.ToString("yyyy-MM-dd") & " 00:00:00', 102) "

        If Origem <> "" Then sWOrg = "[Origem]=@Origem "
        If identificador <> -1 Then sWIden = "[Identificador]=" & identificador & " "

        If sWOrg = "" And sWIden = "" Then
            sWhere = "WHERE   " & sWDate
        ElseIf sWOrg <> "" And sWIden <> "" Then
            sWhere = "WHERE   " & sWOrg & " AND " & sWIden & " AND " & sWDate
        ElseIf sWOrg <> "" And sWIden = "" Then
            sWhere = "WHERE   " & sWOrg & " AND " & sWDate
        ElseIf sWOrg = "" And sWIden <> "" Then
            sWhere = "WHERE   " & sWIden & " AND " & sWDate
        End If

        If MaxElementos <= 0 Then
            sSql &= "SELECT	  " + vbCrLf
        Else
            sSql &= "SELECT	TOP(" & MaxElementos & ") " + vbCrLf
        End If

        sSql &= "      	[Id], [DataCriacao], [Tipo], CASE WHEN Tipo=1 THEN 'Erro' WHEN Tipo=4 THEN 'Informação' WHEN Tipo=2 THEN 'Aviso' END TipoDescr, [Mensagem], [identificador], [Origem], [Utilizador]  " + vbCrLf
        sSql &= "FROM     velvovo_SysLog  " + vbCrLf
        sSql &= sWhere & vbCrLf
        sSql &= "ORDER BY [DataCriacao] " + vbCrLf

        Try
            dTable = New DataTable
            Using cn As New SqlClient.SqlConnection(mConnstr)
                cn.Open()
                Using adapt As New SqlClient.SqlDataAdapter(sSql, cn)
                    If Origem <> "" Then adapt.SelectCommand.Parameters.AddWithValue("@Origem", Origem)
                    adapt.Fill(dTable)
                End Using
                cn.Close()
            End Using
        Catch ex As Exception

        End Try

        Return dTable
    End Function

    ''' <summary>
    ''' Moves rows older than Numdias days to the archive. The delete runs only after the copy
    ''' succeeded, and copied rows keep their Id. Returns False on any failure instead of
    ''' throwing.
    ''' </summary>
    Private Function CleanEntrysOlderThan(Numdias As Integer) As Boolean
        Dim retval As Boolean = True
        Dim sSql As String = String.Empty
        Dim sDel As String = String.Empty

        Try
            sSql &= "INSERT INTO	[velvovo_SysLogHist] " + vbCrLf
            sSql &= "     SELECT      *  " + vbCrLf
            sSql &= "     FROM        [velvovo_SysLog]  " + vbCrLf
            ' SELECT * relies on both tables having the same columns in the same order, as
            ' TableCreate defines them; the Id values are copied unchanged into the archive's
            ' non-identity Id.
            sSql &= "     WHERE       (datacriacao < DATEADD(day, -" & Numdias & ", SYSDATETIME())) " + vbCrLf
            sSql &= "     ORDER BY    velvovo_SysLog.Id  " + vbCrLf
            sSql &= ";" + vbCrLf
            ' Uses the same cutoff expression as the copy, so it targets the rows just archived.
            sDel = "DELETE FROM [velvovo_SysLog] WHERE (datacriacao < DATEADD(day, -" & Numdias & ", SYSDATETIME())) " + vbCrLf


            Using cn As New SqlClient.SqlConnection(mConnstr)
                Using cmd As New SqlClient.SqlCommand(sSql)
                    cmd.Connection = cn
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    ' A failed copy throws above, so the rows it did not archive stay in the log.
                    cmd.CommandText = sDel
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using
        Catch ex As Exception
            'nada a fazer...
            retval = False
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Permanently removes archive rows older than Numdias days. It returns False on any failure
    ''' instead of throwing.
    ''' </summary>
    Private Function CleanEntrysHistOlderThan(Numdias As Integer) As Boolean
        Dim retval As Boolean = True
        Dim sSql As String = String.Empty

        Try
            sSql &= "DELETE FROM [velvovo_SysLogHist] WHERE (datacriacao < DATEADD(day, -" & Numdias & ", SYSDATETIME())) " + vbCrLf

            Using cn As New SqlClient.SqlConnection(mConnstr)
                Using cmd As New SqlClient.SqlCommand(sSql)
                    cmd.Connection = cn
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using
        Catch ex As Exception
            'nada a fazer...
            retval = False
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Copies the NumElements lowest Ids to the archive, then, once the copy succeeded, deletes
    ''' those rows from the log. Returns False on failure.
    ''' </summary>
    Public Function MoveTopEntrysToHist(NumElements As Integer) As Boolean
        Dim retval As Boolean = True
        Dim sSql As String = String.Empty
        Dim sDel As String = String.Empty

        Try
            sSql &= "INSERT INTO	[velvovo_SysLogHist] " + vbCrLf
            ' TOP with ORDER BY Id picks the oldest entries by insertion order. If any selected Id
            ' is already in the archive, the primary key makes the whole INSERT fail, so nothing
            ' is deleted and False is returned.
            sSql &= "     SELECT      TOP ( " & NumElements & ") *  " + vbCrLf
            sSql &= "     FROM        [velvovo_SysLog]  " + vbCrLf
            sSql &= "     ORDER BY    velvovo_SysLog.Id  " + vbCrLf
            sSql &= ";" + vbCrLf

            sDel &= " DELETE  TOP ( " & NumElements & ")  " + vbCrLf
            sDel &= "     FROM        [velvovo_SysLog]  " + vbCrLf
            ' Only rows whose Id is present in the archive can be deleted, so a row that was never
            ' copied stays in the log.
            sDel &= "     WHERE       Id IN (SELECT Id FROM [velvovo_SysLogHist])  " + vbCrLf

            Using cn As New SqlClient.SqlConnection(mConnstr)
                Using cmd As New SqlClient.SqlCommand(sSql)
                    cmd.Connection = cn
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = sDel
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using
        Catch ex As Exception
            'nada a fazer...
            retval = False
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' The log is cleared only after the copy succeeds, and only of the rows that stand in the
    ''' archive. Each failure sets an error type and message. Otherwise the result is returned
    ''' as constructed.
    ''' </summary>
    Public Function MoveAllEntrysToHist() As lorreTia.SbsResult
        Dim retval As New lorreTia.SbsResult

        ' TableClean deletes only log rows whose Id is in the archive, so entries written between
        ' the copy and the delete stay in the log.
        If CopyAllToHist() = True Then
            If TableClean(mLogName) = False Then
                retval.Type = lorreTia.EnumResultType.error
                retval.Message = "Não foi possivel limpar histórico de Logs."
            End If
        Else
            retval.Type = lorreTia.EnumResultType.error
            retval.Message = "Não foi possivel Copiar logs para historico."
        End If

        Return retval
    End Function

    ''' <summary>
    ''' In the four restriction slots of the SqlClient "Tables" schema (catalog, owner, table name,
    ''' table type), only the name is set, so a table of that name in any schema counts. Any error
    ''' yields False.
    ''' </summary>
    Private Function TableExists(tablename As String) As Boolean
        Dim retval As Boolean = False
        Dim tables As DataTable = Nothing
        Dim restrictions(3) As String

        Try
            Using con As New SqlClient.SqlConnection(mConnstr)
                con.Open()
                restrictions(2) = tablename
                tables = con.GetSchema("Tables", restrictions)

                If tables.Rows.Count = 0 Then
                    retval = False
                Else
                    retval = True
                End If
                con.Close()
                tables.Dispose()
            End Using
        Catch ex As Exception
            'nada a fazer...
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Any name other than the log table creates the archive. Both tables share the same columns,
    ''' but only the log's Id is an IDENTITY, so the archive accepts the copied Id values as they
    ''' are. Errors are swallowed.
    ''' </summary>
    Private Function TableCreate(tablename As String) As Boolean
        Dim retval As Boolean
        Dim sSql As String = String.Empty

        Try
            If (tablename = mLogName) Then
                sSql &= "CREATE TABLE [dbo].[velvovo_SysLog] " + vbCrLf
                sSql &= "    ( " + vbCrLf
                sSql &= "       [Id] [int] IDENTITY(1,1), " + vbCrLf
                sSql &= "       [DataCriacao] [datetime] NOT NULL, " + vbCrLf
                sSql &= "       [Tipo] [smallint] NOT NULL, " + vbCrLf
                sSql &= "       [Mensagem] [nvarchar](4000) NOT NULL, " + vbCrLf
                sSql &= "       [Identificador] [int] NOT NULL, " + vbCrLf
                sSql &= "       [Origem] [nvarchar](250) NOT NULL, " + vbCrLf
                sSql &= "       [Utilizador] [nvarchar](250) NULL, " + vbCrLf
                sSql &= "       CONSTRAINT [PK_velvovo_SysLog] PRIMARY KEY CLUSTERED  " + vbCrLf
                sSql &= "           ( " + vbCrLf
                sSql &= "               [Id] Asc " + vbCrLf
                sSql &= "           ) " + vbCrLf
                sSql &= "       WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] " + vbCrLf
                sSql &= "    ) " + vbCrLf
                sSql &= "    ON [PRIMARY] " + vbCrLf
            Else
                'Tabela de Historico é sempre criada!
                sSql &= "CREATE TABLE [dbo].[velvovo_SysLogHist] " + vbCrLf
                sSql &= "    ( " + vbCrLf
                sSql &= "       [Id] [int] NOT NULL, " + vbCrLf
                sSql &= "       [DataCriacao] [datetime] NOT NULL, " + vbCrLf
                sSql &= "       [Tipo] [smallint] NOT NULL, " + vbCrLf
                sSql &= "       [Mensagem] [nvarchar](4000) NOT NULL, " + vbCrLf
                sSql &= "       [Identificador] [int] NOT NULL, " + vbCrLf
                sSql &= "       [Origem] [nvarchar](250) NOT NULL, " + vbCrLf
                sSql &= "       [Utilizador] [nvarchar](250) NULL, " + vbCrLf
                sSql &= "       CONSTRAINT [PK_velvovo_SysLogHist] PRIMARY KEY CLUSTERED  " + vbCrLf
                sSql &= "           ( " + vbCrLf
                sSql &= "               [Id] Asc " + vbCrLf
                sSql &= "           ) " + vbCrLf
                sSql &= "       WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] " + vbCrLf
                sSql &= "    ) " + vbCrLf
                sSql &= "    ON [PRIMARY] " + vbCrLf
            End If

            Using cn As New SqlClient.SqlConnection(mConnstr)
                Using cmd As New SqlClient.SqlCommand(sSql)
                    cmd.Connection = cn
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using
        Catch ex As Exception
            'nada a fazer...
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Drops the table only if OBJECT_ID finds a user table of that name in dbo, so calling it for
    ''' a missing table still succeeds and returns True.
    ''' </summary>
    Private Function TableDelete(tablename As String) As Boolean
        Dim retval As Boolean = False
        Dim sSql As String = String.Empty

        Try
            sSql = "IF OBJECT_ID('dbo." & tablename & "', 'U') IS NOT NULL "
            sSql &= "BEGIN "
            sSql &= "DROP TABLE dbo." & tablename & " "
            sSql &= "END"

            Using cn As New SqlClient.SqlConnection(mConnstr)
                Using cmd As New SqlClient.SqlCommand(sSql)
                    cmd.Connection = cn
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using
            retval = True
        Catch ex As Exception
            'nada a fazer...
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Copies every log row in one statement. If any Id already exists in the archive, the primary
    ''' key fails the whole insert and False is returned with nothing copied.
    ''' </summary>
    Private Function CopyAllToHist() As Boolean
        Dim retval As Boolean = True

        Dim sSql As String = String.Empty

        Try
            sSql &= "INSERT INTO	[velvovo_SysLogHist] " + vbCrLf
            sSql &= "     SELECT      *  " + vbCrLf
            sSql &= "     FROM        [velvovo_SysLog]  " + vbCrLf
            sSql &= "     ORDER BY    velvovo_SysLog.Id  " + vbCrLf

            Using cn As New SqlClient.SqlConnection(mConnstr)
                Using cmd As New SqlClient.SqlCommand(sSql)
                    cmd.Connection = cn
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using
        Catch ex As Exception
            retval = False
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' For the log table, only rows already present in the archive are deleted; any other name
    ''' empties the archive completely.
    ''' </summary>
    Private Function TableClean(tablename As String) As Boolean
        Dim retval As Boolean = True

        Dim sSql As String = String.Empty

        Try
            If (tablename = mLogName) Then
                sSql = "DELETE FROM [velvovo_SysLog] WHERE Id IN (SELECT Id FROM [velvovo_SysLogHist]) " + vbCrLf
            Else
                sSql = "DELETE FROM [velvovo_SysLogHist] " + vbCrLf
            End If
            Using cn As New SqlClient.SqlConnection(mConnstr)
                Using cmd As New SqlClient.SqlCommand(sSql)
                    cmd.Connection = cn
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using
        Catch ex As Exception
            'nada a fazer...
            retval = False
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Appends one line such as "dd-MM-yyyy HH:mm:ss :text" to sFile, creating the file if it does
    ''' not exist. It uses no database, and I/O errors are not caught, so they reach the caller.
    ''' </summary>
    Public Sub Log(ByVal sFile As String, ByVal sTxt As String)
        Using w = File.AppendText(sFile)
            w.WriteLine("{0} {1} :{2}",
                        Date.Now.ToString("dd-MM-yyyy"),
                        Date.Now.ToString("HH:mm:ss"),
                        sTxt)
        End Using
    End Sub

End Class
