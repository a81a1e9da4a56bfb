' Stand-in for the kernel library velvovoKernel2022S (outside code that can't be had here):
' only the members the connector calls. HelpDb works for real with SqlClient on the ERP's
' database: DOCGCCAB and the kernel's print queue IMPRESSA (CHAVE, UTILIZ, TPDOC, ANO, SERIE,
' NUMERO, VIAS, HASH).

''' <summary>
''' The kernel's shared database settings and its table helpers. Where and order are SQL text
''' given by the caller.
''' </summary>
Public Class HelpDb

    Public Shared DbServer As String
    Public Shared DbDataBase As String
    Public Shared DbUserId As String
    Public Shared DbPassword As String

    Public Shared Function NotNull(Of T)(Value As T, DefaultValue As T) As T
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        Return Value
    End Function

    Friend Shared Function ConnectionString(server As String, database As String, user As String, password As String) As String
        Return String.Format("data source={0};initial catalog={1};user id={2};password={3};", server, database, user, password)
    End Function

    Friend Shared Function Query(connStr As String, sql As String, ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(connStr), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Call New SqlDataAdapter(cmd).Fill(dt)
        End Using
        Return dt
    End Function

    Private Shared Function GenericGet(table As String, where As String, order As String) As DataTable
        Dim sql As String = "SELECT * FROM " & table
        If where <> "" Then sql &= " WHERE " & where
        If order <> "" Then sql &= " ORDER BY " & order
        Return Query(ConnectionString(DbServer, DbDataBase, DbUserId, DbPassword), sql)
    End Function

    Public Shared Function DocGcCabGenericGet(where As String, order As String) As DataTable
        Return GenericGet("DOCGCCAB", where, order)
    End Function

    Public Shared Function ImpressaGenericGet(where As String, order As String) As DataTable
        Return GenericGet("IMPRESSA", where, order)
    End Function

    Public Shared Sub ImpressaGenericDel(where As String)
        Query(ConnectionString(DbServer, DbDataBase, DbUserId, DbPassword), "DELETE FROM IMPRESSA WHERE " & where)
    End Sub

    Public Shared Sub ImpressaGenericInsert(chave As Integer, utilizador As String, tpdoc As String, ano As Integer, serie As String, numero As Integer, vias As Integer, hash As String)
        Query(ConnectionString(DbServer, DbDataBase, DbUserId, DbPassword),
              "INSERT INTO IMPRESSA (CHAVE, UTILIZ, TPDOC, ANO, SERIE, NUMERO, VIAS, HASH) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
              chave, utilizador, tpdoc, ano, serie, numero, vias, hash)
    End Sub

End Class
