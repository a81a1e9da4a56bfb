' SQL Server stand-in (SQL Server can't be had on these machines): a TDS server on 127.0.0.1 that
' hands the statements of the project's SqlClient to SQLite, rewritten from T-SQL where SQLite
' needs it. Usage: SqlServer.exe PORT DBFILE [SCRIPT.sql ...]. The scripts run once, when the
' database file is new: first this folder's schema.sql (the ERP's tables and the rows the ERP
' always holds), then the T-SQL scripts given (the project's own database objects).

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program

    Sub Main(args() As String)
        Dim port As Integer = CInt(args(0))
        Dim isNew As Boolean = Not File.Exists(args(1))
        Dim db As New Database(args(1))
        If isNew Then
            db.RunScript(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")), False)
            For Each script As String In args.Skip(2)
                db.RunScript(File.ReadAllText(script), True)
            Next
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port & " (" & args(1) & ")")
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New TdsSession(client, db).Run())
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

End Module
