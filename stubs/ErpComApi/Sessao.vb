' Stand-in for the ERP's COM API (a host program that can't be had here): only the classes and
' members the connector calls, found by CreateObject through their ProgId. The session is kept in
' shared state; the data is read and written with SqlClient on the company's database, named with
' the logins the API accepts in PercIni\empresas.ini.

''' <summary>The open session: the company's database, shared by every object of the API.</summary>
Friend Module Sessao

    Private mConnection As String
    Private mAbertas As Integer

    Friend Sub Abrir(connection As String)
        SyncLock GetType(Sessao)
            mConnection = connection
            mAbertas += 1
        End SyncLock
    End Sub

    Friend Sub Fechar()
        SyncLock GetType(Sessao)
            If mAbertas > 0 Then mAbertas -= 1
        End SyncLock
    End Sub

    ''' <summary>The database of the open session; throws when no session is open.</summary>
    Friend Function Ligacao() As String
        If mAbertas = 0 Then Throw New InvalidOperationException("A sessão da API não está iniciada.")
        Return mConnection
    End Function

    ''' <summary>Runs a call of the API in the open session: 0 when it ends well, 1 with its
    ''' message in mensagem (what UltimaMensagem gives) otherwise.</summary>
    Friend Function Executa(ByRef mensagem As String, acao As Action) As Integer
        Try
            Ligacao()
            acao()
            mensagem = ""
            Return 0
        Catch ex As Exception
            mensagem = ex.Message
            Return 1
        End Try
    End Function

    Friend Function Query(sql As String, ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(Ligacao()), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Call New SqlDataAdapter(cmd).Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>Copies a row into the properties of obj, named by map (property, column).</summary>
    Friend Sub Carregar(obj As Object, row As DataRow, map(,) As String)
        For i As Integer = 0 To map.GetUpperBound(0)
            Dim p = obj.GetType.GetProperty(map(i, 0))
            Dim v As Object = row(map(i, 1))
            If IsDBNull(v) Then
                p.SetValue(obj, If(p.PropertyType Is GetType(String), "", If(p.PropertyType.IsValueType, Activator.CreateInstance(p.PropertyType), Nothing)))
            ElseIf p.PropertyType Is GetType(Object) Then
                p.SetValue(obj, v)
            Else
                p.SetValue(obj, Convert.ChangeType(v, p.PropertyType))
            End If
        Next
    End Sub

    ''' <summary>INSERT INTO table of the columns in map, valued from the properties of obj and the extra pairs.</summary>
    Friend Sub Inserir(table As String, obj As Object, map(,) As String, ParamArray extra() As Object)
        Dim cols As New List(Of String)
        Dim values As New List(Of Object)
        For i As Integer = 0 To map.GetUpperBound(0)
            cols.Add(map(i, 1))
            values.Add(obj.GetType.GetProperty(map(i, 0)).GetValue(obj))
        Next
        For i As Integer = 0 To extra.Length - 1 Step 2
            cols.Add(extra(i))
            values.Add(extra(i + 1))
        Next
        Query("INSERT INTO " & table & " (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", cols.Select(Function(c, i) "@p" & i)) & ")", values.ToArray)
    End Sub

End Module

''' <summary>The API's session: Iniciar opens it for a company and a login it knows.</summary>
<ComVisible(True), ProgId("SAGEBGCOAPI10.BaseBusiness")>
Public Class BaseBusiness

    Public Property PercLOG As String = ""
    Public Property PercIni As String = ""
    Public Property Empresa As String = ""
    Public Property Login As String = ""
    Public Property Password As String = ""
    Public Property Api_Debug As Boolean

    ''' <summary>0 when the session opens; otherwise an error number, also written to the diagnostic file.</summary>
    Public Function Iniciar() As Integer
        Dim ini As Dictionary(Of String, Dictionary(Of String, String)) = LerIni(Path.Combine(PercIni, "empresas.ini"))
        Dim empresa As Dictionary(Of String, String) = Nothing
        Dim pass As String = Nothing
        If Not ini.TryGetValue(If(Me.Empresa, ""), empresa) Then Return Erro(1, "A empresa " & Me.Empresa & " não existe.")
        If Not ini.ContainsKey("Logins") OrElse Not ini("Logins").TryGetValue(If(Login, ""), pass) OrElse pass <> Password Then Return Erro(2, "Utilizador " & Login & " ou palavra-passe inválidos.")
        Sessao.Abrir(String.Format("data source={0};initial catalog={1};user id={2};password={3};", empresa("Servidor"), empresa("BaseDados"), empresa("Utilizador"), empresa("Password")))
        Return 0
    End Function

    Public Function Terminar() As Integer
        Sessao.Fechar()
        Return 0
    End Function

    ''' <summary>Writes the error first in PercLOG\SageBGCOApi.xml, before the older ones; the name is
    ''' joined with a backslash as on Windows, as the connector reads it.</summary>
    Private Function Erro(num As Integer, msg As String) As Integer
        Dim file As String = PercLOG & "\SageBGCOApi.xml"
        Try
            Dim doc As XDocument = If(IO.File.Exists(file), XDocument.Load(file), New XDocument(New XElement("DIAGNOSTICO")))
            doc.Root.AddFirst(New XElement("ERRO", New XElement("NUM", num), New XElement("MSG", msg), New XElement("DATA", Now.ToString("s"))))
            doc.Save(file)
        Catch ex As IOException
        End Try
        Return num
    End Function

    ''' <summary>Sections and their key=value lines; names ignore case.</summary>
    Private Shared Function LerIni(file As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim ini As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim sec As Dictionary(Of String, String) = Nothing
        If Not IO.File.Exists(file) Then Return ini
        For Each line As String In IO.File.ReadAllLines(file).Select(Function(l) l.Trim)
            If line.StartsWith("[") Then
                sec = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ini(line.Trim("["c, "]"c)) = sec
            ElseIf sec IsNot Nothing AndAlso line.Contains("=") AndAlso Not line.StartsWith(";") Then
                sec(line.Substring(0, line.IndexOf("=")).Trim) = line.Substring(line.IndexOf("=") + 1).Trim
            End If
        Next
        Return ini
    End Function

End Class

<ComVisible(True), ProgId("SAGEBGCOAPI10.ParametrosAplicacao")>
Public Class ParametrosAplicacao

    ''' <summary>The national VAT regime, PARAMAPL.REGIVANC.</summary>
    Public ReadOnly Property RegIvaNacional As String
        Get
            Return Sessao.Query("SELECT REGIVANC FROM PARAMAPL").Rows(0)(0).ToString
        End Get
    End Property

End Class
