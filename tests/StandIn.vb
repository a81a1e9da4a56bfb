Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Test helper: runs the tests from the repository's root, as the README's start does, with the
''' program's App.config, and starts the SQL Server stand-in once, on a new database, on the port
''' that the settings name.
''' </summary>
Public Module StandIn

    Private mServer As Process

    Public ReadOnly Property Root As String
        Get
            Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
            While Not File.Exists(Path.Combine(dir, "README.md"))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
            End While
            Return dir
        End Get
    End Property

    ''' <summary>Starts the stand-in on first use and returns a connection string to it.</summary>
    Public Function Connection() As String
        If mServer Is Nothing Then
            Directory.SetCurrentDirectory(Root)
            For Each folder As String In {"run/erp", "run/pdf", "run/mapas"}
                Directory.CreateDirectory(folder)
            Next
            Dim port As String = ConfigurationManager.AppSettings("BDServer").Split(","c)(1)
            Dim db As String = Path.Combine(Path.GetTempPath, "standin-" & Guid.NewGuid.ToString("N") & ".db")
            Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
            mServer = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}""", Path.Combine(bin, "SqlServer.exe"), port, db, Path.Combine(bin, "velvovo_objetos.sql"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            mServer.StandardOutput.ReadLine()
            Dim stopServer As EventHandler = Sub()
                                                 If Not mServer.HasExited Then mServer.Kill() : mServer.WaitForExit()
                                                 File.Delete(db)
                                             End Sub
            AddHandler AppDomain.CurrentDomain.DomainUnload, stopServer
            AddHandler AppDomain.CurrentDomain.ProcessExit, stopServer
        End If
        Return cydeLia.SbsHlpDb.DbSysBuildConnectionString()
    End Function

    ''' <summary>Runs a statement on the stand-in's database with @p0, @p1... as parameters.</summary>
    Public Function Sql(statement As String, ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Connection()
        Using cn As New SqlConnection(String.Format("data source={0};initial catalog={1};user id=sa;password=x", ConfigurationManager.AppSettings("BDServer"), ConfigurationManager.AppSettings("BDBaseDados"))), cmd As New SqlCommand(statement, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Call New SqlDataAdapter(cmd).Fill(dt)
        End Using
        Return dt
    End Function

End Module
