Imports cydeLia
Imports Xunit

Public Class LoggerTests

    Private Shared Function NewLogger(origem As String) As SbsLogger
        StandIn.Connection()
        Dim s As New WsSettings
        SbsHlpDb.mDbServer = s.DBServer : SbsHlpDb.mDbDataBase = s.DBBaseDados : SbsHlpDb.mDbUserId = s.DBUser : SbsHlpDb.mDbPassword = s.DBPassword
        Return New SbsLogger(SbsHlpDb.DbSysBuildConnectionString, origem, "tester")
    End Function

    <Fact>
    Public Sub EntriesAreWrittenReadAndArchived()
        Dim log As SbsLogger = NewLogger("LoggerTests")
        ' The counts below are checked against this baseline because earlier tests may already
        ' have left rows in the same log table.
        Dim before As Integer = log.NumEntrys()
        log.WriteEntry("primeira", SbsLogger.LogEntryType.EntryInformation, 7)
        log.WriteEntry("o erro d'agora", SbsLogger.LogEntryType.EntryError, 7)
        Assert.Equal(before + 2, log.NumEntrys())

        Dim last As lorreTia.LogEntry = log.ReadEntryLast("LoggerTests", 7)
        ' The assertion expects the apostrophe to be removed from the stored message.
        Assert.Equal("o erro dagora", last.Message)
        ' The error entry is stored with Tipo 1.
        Assert.Equal(1, last.Tipo)
        Assert.Equal(Date.Today, last.DataCriacao.Date)
        ' The assertions expect errors to be found only among entries after the given Id: one
        ' below the error entry gives true, and its own Id gives false.
        Assert.True(log.ExistEntryErrors(last.Id - 1, "LoggerTests"))
        Assert.False(log.ExistEntryErrors(last.Id, "LoggerTests"))

        Dim rows As DataTable = log.ReadEntrys(0, "LoggerTests", 7, 1)
        Assert.Equal(1, rows.Rows.Count)
        ' Both entries written today match today's date with 0 as the last argument, and none
        ' match tomorrow's.
        Assert.Equal(2, log.ReadEntrysByDate(Date.Today, "LoggerTests", 7, 0).Rows.Count)
        Assert.Equal(0, log.ReadEntrysByDate(Date.Today.AddDays(1), "LoggerTests", 7, 0).Rows.Count)

        ' The lowest Id in the whole table is noted first, so the check below can show that "top"
        ' means the oldest entry, of any origin.
        Dim oldest As Object = StandIn.Sql("SELECT MIN(Id) FROM velvovo_SysLog").Rows(0)(0)
        Assert.True(log.MoveTopEntrysToHist(1))
        Assert.Equal(before + 1, log.NumEntrys())
        Assert.Equal(1, StandIn.Sql("SELECT Id FROM velvovo_SysLogHist WHERE Id = @p0", oldest).Rows.Count)

        ' A new logger moves entries older than 30 days to the archive and purges archived ones older than 90.
        StandIn.Sql("INSERT INTO velvovo_SysLog (DataCriacao, Tipo, Mensagem, Identificador, Origem) VALUES (@p0, 4, 'antiga', 8, 'LoggerTests')", Date.Now.AddDays(-40))
        ' This archived row is 100 days old, past the 90-day limit, so the next constructor should
        ' purge it.
        StandIn.Sql("INSERT INTO velvovo_SysLogHist (Id, DataCriacao, Tipo, Mensagem, Identificador, Origem) VALUES (-5, @p0, 4, 'muito antiga', 8, 'LoggerTests')", Date.Now.AddDays(-100))
        log = NewLogger("LoggerTests")
        ' ReadEntryLast returns an entry with Id -1 when nothing matches. Identifier 8 is gone
        ' from the log because its 40-day-old entry was moved at construction.
        Assert.Equal(-1L, log.ReadEntryLast("LoggerTests", 8).Id)
        ' Only "antiga" is left in the archive for identifier 8, so "muito antiga" was purged.
        Assert.Equal({"antiga"}, StandIn.Sql("SELECT Mensagem FROM velvovo_SysLogHist WHERE Identificador = 8").Rows.Cast(Of DataRow).Select(Function(r) r(0)).ToArray)

        ' A copy that fails, here on an Id the archive already holds, leaves the old entries in the log.
        StandIn.Sql("INSERT INTO velvovo_SysLog (DataCriacao, Tipo, Mensagem, Identificador, Origem) VALUES (@p0, 4, 'repetida', 9, 'LoggerTests')", Date.Now.AddDays(-40))
        ' Pre-copying the row gives the archive its Id already, so the constructor's copy
        ' collides.
        StandIn.Sql("INSERT INTO velvovo_SysLogHist SELECT * FROM velvovo_SysLog WHERE Mensagem = 'repetida'")
        log = NewLogger("LoggerTests")
        Assert.NotEqual(-1L, log.ReadEntryLast("LoggerTests", 9).Id)
        ' These rows are removed so the later MoveAllEntrysToHist does not hit the same collision.
        StandIn.Sql("DELETE FROM velvovo_SysLog WHERE Mensagem = 'repetida'")
        StandIn.Sql("DELETE FROM velvovo_SysLogHist WHERE Mensagem = 'repetida'")

        Assert.Equal(lorreTia.EnumResultType.success, log.MoveAllEntrysToHist().Type)
        Assert.Equal(0, log.NumEntrys())
        Assert.Equal(-1L, log.ReadEntryLast("LoggerTests", 7).Id)
        ' The three archived rows are "primeira", "o erro dagora" and "antiga", because "muito
        ' antiga" was purged and "repetida" was deleted.
        Assert.Equal(3, StandIn.Sql("SELECT Id FROM velvovo_SysLogHist WHERE Origem = @p0", "LoggerTests").Rows.Count)
    End Sub

    <Fact>
    Public Sub AnUnreachableDatabaseFailsTheConstructorButNotWriteEntry()
        ' Port 1 on loopback with a 2-second timeout makes the connection fail quickly.
        Dim cs As String = "data source=127.0.0.1,1;initial catalog=x;user id=sa;password=x;Connect Timeout=2"
        ' The constructor already uses the database, as the archiving checks above show, so a bad
        ' connection string makes it throw.
        Assert.ThrowsAny(Of Exception)(Function() New SbsLogger(cs, "x", "y"))
        Dim log As SbsLogger = NewLogger("LoggerTests2")
        ' The private connection string is replaced only after a successful construction, so that
        ' WriteEntry alone meets the unreachable server. The test passes as long as WriteEntry
        ' does not throw.
        Dim field = GetType(SbsLogger).GetField("mConnstr", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        field.SetValue(log, cs)
        log.WriteEntry("perdida")
    End Sub

End Class
