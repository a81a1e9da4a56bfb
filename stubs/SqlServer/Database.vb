' SQL Server stand-in: runs T-SQL on SQLite. Each statement is rewritten, only in the forms the
' project sends and SQLite does not run as written, into SQLite with the same result; nothing
' inside a string literal is touched but a date, which is kept in one canonical text form.

Imports System.Globalization

''' <summary>SQL Server's default collation: case-insensitive, trailing spaces ignored.</summary>
<SqliteFunction(Name:="CI", FuncType:=FunctionType.Collation)>
Public Class CaseInsensitiveCollation
    Inherits SqliteFunction
    Public Overrides Function Compare(a As String, b As String) As Integer
        Return String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), CultureInfo.InvariantCulture, CompareOptions.IgnoreCase)
    End Function
End Class

''' <summary>A rowversion value: the 8-byte big-endian form of a counter.</summary>
<SqliteFunction(Name:="ROWVERSION_BYTES", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class RowVersionBytes
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Dim b() As Byte = BitConverter.GetBytes(Convert.ToInt64(args(0)))
        Array.Reverse(b)
        Return b
    End Function
End Class

Public Class Database

    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private Const Now As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Private ReadOnly mConn As SqliteConnection
    Private mTextColumns As Dictionary(Of String, Dictionary(Of String, Boolean))

    Public Sub New(path As String)
        SqliteFunction.RegisterFunction(GetType(CaseInsensitiveCollation))
        SqliteFunction.RegisterFunction(GetType(RowVersionBytes))
        mConn = New SqliteConnection("Data Source=" & path)
        mConn.Open()
        Using cmd As New SqliteCommand("CREATE TABLE IF NOT EXISTS stub_procedures (NAME nvarchar PRIMARY KEY COLLATE CI, BODY nvarchar)", mConn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs a script: SQLite DDL as it stands, or T-SQL batches separated by GO lines.</summary>
    Public Sub RunScript(script As String, tsql As Boolean)
        If Not tsql Then
            Using cmd As New SqliteCommand(AddCollation(script), mConn)
                cmd.ExecuteNonQuery()
            End Using
            Return
        End If
        For Each batch As String In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            ' Only the name and the body between AS BEGIN and the last END are kept. The declared
            ' parameters and their defaults are dropped, so the body later runs with only the
            ' values the caller passes, where SQL Server would apply the defaults.
            Dim proc As Match = Regex.Match(batch, "^(?:\s|--[^\n]*)*CREATE\s+PROCEDURE\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*?)\bAS\s+BEGIN\b(.*)\bEND\s*$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If proc.Success Then
                Using cmd As New SqliteCommand("INSERT OR REPLACE INTO stub_procedures VALUES (@n, @b)", mConn)
                    cmd.Parameters.AddWithValue("@n", proc.Groups(1).Value)
                    cmd.Parameters.AddWithValue("@b", proc.Groups(3).Value)
                    cmd.ExecuteNonQuery()
                End Using
            ElseIf batch.Trim <> "" Then
                For Each r As StatementResult In Execute(batch, New Dictionary(Of String, Object))
                    If r.ErrorMessage IsNot Nothing Then Throw New InvalidOperationException(r.ErrorMessage)
                Next
            End If
        Next
    End Sub

    Public Function ExecuteProcedure(name As String, params As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim body As Object
        SyncLock mConn
            Using cmd As New SqliteCommand("SELECT BODY FROM stub_procedures WHERE NAME = @n", mConn)
                cmd.Parameters.AddWithValue("@n", Regex.Replace(name, "^(\[?dbo\]?\.)", "", RegexOptions.IgnoreCase))
                body = cmd.ExecuteScalar()
            End Using
        End SyncLock
        If body Is Nothing Then Return New List(Of StatementResult) From {New StatementResult With {.ErrorMessage = "Could not find stored procedure '" & name & "'."}}
        Return Execute(body, params)
    End Function

    ''' <summary>Runs each statement of a batch; an error ends only its own statement.</summary>
    Public Function Execute(batch As String, params As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        SyncLock mConn
            For Each stmt As List(Of Token) In SplitStatements(Tokenize(batch))
                Dim res As New StatementResult
                Try
                    Run(Rewrite(stmt), params, res)
                Catch ex As Exception
                    ' An error ends only the statement it occurs in and the batch goes on, unlike
                    ' SQL Server, where some errors, such as a failed conversion, abort the rest
                    ' of the batch.
                    res = New StatementResult With {.ErrorMessage = ex.Message}
                End Try
                results.Add(res)
            Next
        End SyncLock
        Return results
    End Function

    Private Sub Run(sql As String, params As Dictionary(Of String, Object), res As StatementResult)
        Using cmd As New SqliteCommand(sql, mConn)
            For Each m As Match In Regex.Matches(sql, "@\w+")
                If params.ContainsKey(m.Value) AndAlso Not cmd.Parameters.Contains(m.Value) Then cmd.Parameters.AddWithValue(m.Value, ParamValue(params(m.Value)))
            Next
            Dim verb As String = Regex.Match(sql, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then
                    res.Columns = New List(Of ResultColumn)
                    For i As Integer = 0 To reader.FieldCount - 1
                        res.Columns.Add(New ResultColumn With {.Name = reader.GetName(i), .Kind = KindOf(reader.GetDataTypeName(i))})
                    Next
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        res.Rows.Add(row)
                    End While
                    FixKinds(res)
                ElseIf verb = "INSERT" OrElse verb = "UPDATE" OrElse verb = "DELETE" Then
                    res.Count = reader.RecordsAffected
                    res.CurCmd = If(verb = "INSERT", &HC3, If(verb = "UPDATE", &HC5, &HC4))
                End If
            End Using
            If verb = "CREATE" OrElse verb = "DROP" OrElse verb = "ALTER" Then mTextColumns = Nothing
        End Using
    End Sub

    Private Shared Function ParamValue(v As Object) As Object
        If TypeOf v Is Date Then Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
        If TypeOf v Is String Then Return CanonicalDate(v)
        Return v
    End Function

    ''' <summary>The TDS type of a column from its declared type; "" when only the values can tell.</summary>
    Private Shared Function KindOf(declared As String) As ColumnKind
        Dim t As String = Regex.Replace(If(declared, "").ToLowerInvariant, "[\[\]]|\(.*", "").Trim
        Select Case t
            ' tinyint is reported as Int16 here, while SQL Server has its own one-byte unsigned
            ' tinyint type.
            Case "smallint", "tinyint" : Return ColumnKind.Int16
            Case "int", "integer" : Return ColumnKind.Int32
            Case "bigint" : Return ColumnKind.Int64
            Case "bit" : Return ColumnKind.Bit
            ' money, decimal and numeric come back as Float, an inexact type, unlike SQL Server,
            ' which sends them as exact decimal and money values.
            Case "float", "real", "money", "decimal", "numeric", "double" : Return ColumnKind.Float
            Case "datetime", "date", "smalldatetime" : Return ColumnKind.DateTime
            Case "rowversion", "binary", "varbinary", "blob", "image" : Return ColumnKind.Binary
            Case "nvarchar", "varchar", "nchar", "char", "text", "ntext" : Return ColumnKind.Text
        End Select
        Return CType(-1, ColumnKind)
    End Function

    ''' <summary>Types the columns that no declaration types (expressions) from their values, and
    ''' turns canonical date text into dates.</summary>
    Private Shared Sub FixKinds(res As StatementResult)
        For c As Integer = 0 To res.Columns.Count - 1
            Dim col As ResultColumn = res.Columns(c)
            If col.Kind = CType(-1, ColumnKind) Then
                col.Kind = ColumnKind.Text
                Dim v As Object = res.Rows.Select(Function(r) r(c)).FirstOrDefault(Function(x) Not IsDBNull(x))
                If TypeOf v Is Long OrElse TypeOf v Is Integer Then
                    col.Kind = If(res.Rows.All(Function(r) IsDBNull(r(c)) OrElse Math.Abs(CLng(r(c))) <= Integer.MaxValue), ColumnKind.Int32, ColumnKind.Int64)
                ElseIf TypeOf v Is Double Then
                    col.Kind = ColumnKind.Float
                ElseIf TypeOf v Is Byte() Then
                    col.Kind = ColumnKind.Binary
                ElseIf TypeOf v Is Date OrElse (TypeOf v Is String AndAlso Regex.IsMatch(v, "^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$")) Then
                    col.Kind = ColumnKind.DateTime
                End If
            End If
            If col.Kind = ColumnKind.DateTime Then
                For Each r As Object() In res.Rows
                    If TypeOf r(c) Is String Then r(c) = Date.Parse(r(c), CultureInfo.InvariantCulture)
                Next
            End If
        Next
    End Sub

    ''' <summary>A date in the forms the project writes ('MM/dd/yyyy', 'yyyy-MM-dd', with or
    ''' without a time) becomes 'yyyy-MM-dd HH:mm:ss.fff'; any other text stays as it is.</summary>
    Public Shared Function CanonicalDate(s As String) As String
        Dim d As Date
        If Regex.IsMatch(s, "^(\d{2}/\d{2}/\d{4}|\d{4}-\d{2}-\d{2})( \d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$") AndAlso
           Date.TryParseExact(s, {"MM/dd/yyyy", "MM/dd/yyyy HH:mm", "MM/dd/yyyy HH:mm:ss", "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF"},
                              CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.ToString(DateFormat, CultureInfo.InvariantCulture)
        Return s
    End Function

    ''' <summary>Character columns compare as SQL Server's default collation does.</summary>
    Private Shared Function AddCollation(ddl As String) As String
        Return Regex.Replace(ddl, "(\[?\b(?:nvarchar|varchar|nchar|char|ntext|text)\b\]?(?:\s*\(\s*(?:\d+|max)\s*\))?)", "$1 COLLATE CI", RegexOptions.IgnoreCase)
    End Function

#Region "Tokens"

    Public Enum TokenKind
        Space
        Str
        Word
        Bracket
        Number
        Hex
        Symbol
        Raw
    End Enum

    Public Class Token
        Public Kind As TokenKind
        Public Text As String
        Public Sub New(kind As TokenKind, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub
        ''' <summary>The bare name of a word or [bracketed] name.</summary>
        Public Function Name() As String
            If Kind = TokenKind.Bracket Then Return Text.Substring(1, Text.Length - 2)
            If Kind = TokenKind.Word Then Return Text
            Return Nothing
        End Function
        Public Function [Is](ParamArray words() As String) As Boolean
            Return Kind = TokenKind.Word AndAlso words.Any(Function(w) String.Equals(w, Text, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Private Shared ReadOnly TokenPattern As New Regex(
        "\G(?:(?<Space>\s+|--[^\n]*|/\*.*?\*/)|(?<Str>'(?:[^']|'')*')|(?<Hex>0x[0-9A-Fa-f]*)|(?<Number>\d+(?:\.\d*)?(?:[eE][-+]?\d+)?)|" &
        "(?<Word>[@#]*[\w$]+)|(?<Bracket>\[[^\]]*\])|(?<Symbol><=|>=|<>|!=|\|\||.))", RegexOptions.Singleline)

    Public Shared Function Tokenize(sql As String) As List(Of Token)
        Dim list As New List(Of Token)
        For Each m As Match In TokenPattern.Matches(sql)
            For Each k As TokenKind In {TokenKind.Space, TokenKind.Str, TokenKind.Hex, TokenKind.Number, TokenKind.Word, TokenKind.Bracket, TokenKind.Symbol}
                If m.Groups(k.ToString).Success Then list.Add(New Token(k, m.Value)) : Exit For
            Next
        Next
        Return list
    End Function

    Private Shared Function SplitStatements(tokens As List(Of Token)) As List(Of List(Of Token))
        Dim all As New List(Of List(Of Token))
        Dim cur As New List(Of Token)
        For Each t As Token In tokens
            If t.Kind = TokenKind.Symbol AndAlso t.Text = ";" Then
                all.Add(cur) : cur = New List(Of Token)
            Else
                cur.Add(t)
            End If
        Next
        all.Add(cur)
        Return all.Where(Function(s) s.Any(Function(t) t.Kind <> TokenKind.Space)).ToList
    End Function

    Private Shared Function Join(tokens As IEnumerable(Of Token)) As String
        Return String.Concat(tokens.Select(Function(t) t.Text))
    End Function

    ''' <summary>The index of the token that closes the parenthesis opened at index open.</summary>
    Private Shared Function Closing(tokens As List(Of Token), open As Integer) As Integer
        Dim depth As Integer = 0
        For i As Integer = open To tokens.Count - 1
            If tokens(i).Kind = TokenKind.Symbol Then
                If tokens(i).Text = "(" Then depth += 1
                If tokens(i).Text = ")" Then depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        Throw New InvalidOperationException("Incorrect syntax: unbalanced parentheses.")
    End Function

    Private Shared Function NextSolid(tokens As List(Of Token), i As Integer) As Integer
        i += 1
        While i < tokens.Count AndAlso tokens(i).Kind = TokenKind.Space
            i += 1
        End While
        Return i
    End Function

    Private Shared Function PrevSolid(tokens As List(Of Token), i As Integer) As Integer
        i -= 1
        While i >= 0 AndAlso tokens(i).Kind = TokenKind.Space
            i -= 1
        End While
        Return i
    End Function

    Private Shared Function IsSymbol(tokens As List(Of Token), i As Integer, s As String) As Boolean
        Return i >= 0 AndAlso i < tokens.Count AndAlso tokens(i).Kind = TokenKind.Symbol AndAlso tokens(i).Text = s
    End Function

    ''' <summary>The arguments of the call whose "(" is at index open, split at top-level commas.</summary>
    Private Shared Function Arguments(tokens As List(Of Token), open As Integer, close As Integer) As List(Of List(Of Token))
        Dim args As New List(Of List(Of Token))
        Dim cur As New List(Of Token)
        Dim i As Integer = open + 1
        While i < close
            If IsSymbol(tokens, i, "(") Then
                Dim c As Integer = Closing(tokens, i)
                cur.AddRange(tokens.GetRange(i, c - i + 1))
                i = c + 1
                Continue While
            End If
            If IsSymbol(tokens, i, ",") Then
                args.Add(cur) : cur = New List(Of Token)
            Else
                cur.Add(tokens(i))
            End If
            i += 1
        End While
        args.Add(cur)
        Return args
    End Function

#End Region

#Region "Rewrite"

    Private Function Rewrite(stmt As List(Of Token)) As String
        Dim text As String = Join(stmt)
        Dim drop As Match = Regex.Match(text, "^\s*IF\s+OBJECT_ID\s*\(\s*'(?:dbo\.)?(\w+)'\s*,\s*'U'\s*\)\s+IS\s+NOT\s+NULL\s+BEGIN\s+DROP\s+TABLE\s+[\w.\[\]]+\s+END\s*$", RegexOptions.IgnoreCase)
        If drop.Success Then Return "DROP TABLE IF EXISTS [" & drop.Groups(1).Value & "]"
        Dim tokens As List(Of Token) = RewriteExpressions(stmt)
        Dim first As Token = tokens.FirstOrDefault(Function(t) t.Kind <> TokenKind.Space)
        If first IsNot Nothing AndAlso first.Is("CREATE") AndAlso tokens.Any(Function(t) t.Is("TABLE")) Then Return CreateTable(Join(tokens))
        If first IsNot Nothing AndAlso first.Is("DELETE") Then Return DeleteTop(tokens)
        Return Top(tokens)
    End Function

    ''' <summary>Names without [dbo]., hex rowversions, dates, functions and "+" between texts, at
    ''' every depth of parentheses.</summary>
    Private Function RewriteExpressions(tokens As List(Of Token)) As List(Of Token)
        Dim outp As New List(Of Token)
        Dim i As Integer = 0
        While i < tokens.Count
            Dim t As Token = tokens(i)
            Dim nx As Integer = NextSolid(tokens, i)
            If (t.Is("dbo") OrElse t.Text.Equals("[dbo]", StringComparison.OrdinalIgnoreCase)) AndAlso IsSymbol(tokens, i + 1, ".") Then
                i += 2 : Continue While
            ElseIf t.Kind = TokenKind.Hex Then
                Dim hex As String = t.Text.Substring(2)
                outp.Add(New Token(TokenKind.Raw, "X'" & If(hex.Length Mod 2 = 1, "0", "") & hex & "'"))
            ElseIf t.Kind = TokenKind.Str Then
                ' Every string literal that looks like a date is rewritten, even where no date is
                ' meant, and string parameters are treated the same way through ParamValue. SELECT
                ' '01/02/2020' returns 2020-01-02 00:00:00.000 here, where SQL Server returns the
                ' text as written.
                outp.Add(New Token(TokenKind.Str, "'" & CanonicalDate(t.Text.Substring(1, t.Text.Length - 2).Replace("''", "'")).Replace("'", "''") & "'"))
            ElseIf t.Is("INFORMATION_SCHEMA") AndAlso IsSymbol(tokens, i + 1, ".") AndAlso tokens(i + 2).Is("TABLES") Then
                ' TABLE_CATALOG is always 'master' and only tables are listed, whereas SQL Server
                ' gives the current database's name and lists views as well.
                outp.Add(New Token(TokenKind.Raw, "(SELECT 'master' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name COLLATE CI AS TABLE_NAME, 'BASE TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table')"))
                i += 3 : Continue While
            ElseIf t.Kind = TokenKind.Word AndAlso Not t.Is("TOP") AndAlso IsSymbol(tokens, nx, "(") Then
                Dim close As Integer = Closing(tokens, nx)
                Dim args As List(Of String) = Arguments(tokens, nx, close).Select(Function(a) Join(RewriteExpressions(a))).ToList
                outp.Add(New Token(TokenKind.Raw, CallOf(t.Text, args)))
                i = close + 1 : Continue While
            ElseIf IsSymbol(tokens, i, "(") Then
                Dim close As Integer = Closing(tokens, i)
                outp.Add(New Token(TokenKind.Raw, "(" & Join(RewriteExpressions(tokens.GetRange(i + 1, close - i - 1))) & ")"))
                i = close + 1 : Continue While
            Else
                outp.Add(t)
            End If
            i += 1
        End While
        Concatenation(outp)
        Return outp
    End Function

    ''' <summary>A function call with its rewritten arguments.</summary>
    Private Function CallOf(name As String, args As List(Of String)) As String
        Select Case name.ToUpperInvariant
            Case "LEFT" : Return "substr(" & args(0) & ", 1, " & args(1) & ")"
            Case "RIGHT" : Return "substr(" & args(0) & ", -(" & args(1) & "))"
            Case "GETDATE", "SYSDATETIME" : Return Now
            Case "DATEADD"
                Dim unit As String = args(0).Trim.ToLowerInvariant
                ' Units that match none of these prefixes fall through to seconds, so week and
                ' quarter add seconds. millisecond begins with mi and so adds minutes. SQL Server
                ' adds the unit named in each case.
                unit = If(unit.StartsWith("d"), "days", If(unit.StartsWith("mo") OrElse unit = "mm" OrElse unit = "m", "months", If(unit.StartsWith("y"), "years", If(unit.StartsWith("h"), "hours", If(unit.StartsWith("mi") OrElse unit = "n", "minutes", "seconds")))))
                Return "strftime('%Y-%m-%d %H:%M:%f', " & args(2) & ", (" & args(1) & ") || ' " & unit & "')"
            Case "CONVERT"
                Dim type As String = args(0).Trim.ToLowerInvariant
                ' CONVERT ignores a style argument and a length: CONVERT(varchar(10), d, 103)
                ' gives the whole canonical text here, while SQL Server gives dd/mm/yyyy. A
                ' datetime target returns the value unchanged, without parsing it.
                If type.Contains("char") Then Return "CAST(" & args(1) & " AS TEXT)"
                If type.StartsWith("datetime") Then Return args(1)
                Return "CAST(" & args(1) & " AS " & args(0) & ")"
        End Select
        Return name & "(" & String.Join(",", args) & ")"
    End Function

    ''' <summary>"+" becomes "||" where one side is text: a literal, a text function or cast, or a
    ''' character column.</summary>
    Private Sub Concatenation(tokens As List(Of Token))
        For i As Integer = 0 To tokens.Count - 1
            If IsSymbol(tokens, i, "+") Then
                Dim l As Integer = PrevSolid(tokens, i)
                Dim r As Integer = NextSolid(tokens, i)
                ' One side being text is enough to turn + into concatenation: 1 + '2' gives '12'
                ' here, while SQL Server converts the text to a number and gives 3.
                If l >= 0 AndAlso r < tokens.Count AndAlso (IsText(tokens, l, True) OrElse IsText(tokens, r, False)) Then tokens(i) = New Token(TokenKind.Raw, "||")
            End If
        Next
    End Sub

    Private Function IsText(tokens As List(Of Token), i As Integer, leftSide As Boolean) As Boolean
        Dim t As Token = tokens(i)
        If t.Kind = TokenKind.Str Then Return True
        If t.Kind = TokenKind.Raw Then Return Regex.IsMatch(t.Text, "^(substr\(|CAST\(.*\bAS\s+(\[?n?var)?(char|text)\b)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If t.Name Is Nothing Then Return False
        ' A column, perhaps qualified: table.column or alias.column.
        Dim column As String = t.Name
        Dim table As String = Nothing
        If leftSide AndAlso IsSymbol(tokens, i - 1, ".") AndAlso i >= 2 Then table = tokens(i - 2).Name
        If Not leftSide AndAlso IsSymbol(tokens, i + 1, ".") AndAlso i + 2 < tokens.Count Then
            table = column : column = tokens(i + 2).Name
        End If
        Dim cols = TextColumns()
        If table IsNot Nothing AndAlso cols.ContainsKey(table) Then Return cols(table).ContainsKey(column) AndAlso cols(table)(column)
        Dim found = cols.Values.Where(Function(c) c.ContainsKey(column)).ToList
        Return found.Count > 0 AndAlso found.All(Function(c) c(column))
    End Function

    ''' <summary>For each table, its columns and whether each holds text.</summary>
    Private Function TextColumns() As Dictionary(Of String, Dictionary(Of String, Boolean))
        If mTextColumns IsNot Nothing Then Return mTextColumns
        Dim all As New Dictionary(Of String, Dictionary(Of String, Boolean))(StringComparer.OrdinalIgnoreCase)
        Dim tables As New List(Of String)
        Using cmd As New SqliteCommand("SELECT name FROM sqlite_master WHERE type = 'table'", mConn), r As SqliteDataReader = cmd.ExecuteReader()
            While r.Read() : tables.Add(r.GetString(0)) : End While
        End Using
        For Each table As String In tables
            Dim cols As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
            Using cmd As New SqliteCommand("PRAGMA table_info([" & table & "])", mConn), r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read() : cols(r("name")) = KindOf(r("type").ToString) = ColumnKind.Text : End While
            End Using
            all(table) = cols
        Next
        mTextColumns = all
        Return all
    End Function

    ''' <summary>SELECT [DISTINCT] TOP (n) / TOP n becomes LIMIT n at the end of the statement.</summary>
    Private Shared Function Top(tokens As List(Of Token)) As String
        Dim limit As String = Nothing
        For i As Integer = 0 To tokens.Count - 1
            If tokens(i).Is("TOP") Then
                Dim p As Integer = PrevSolid(tokens, i)
                If p >= 0 AndAlso (tokens(p).Is("SELECT", "DISTINCT", "ALL", "DELETE")) Then
                    ' Only a TOP outside parentheses is found, because RewriteExpressions has
                    ' already folded each parenthesised group into one token. A TOP in a subquery
                    ' stays in the text, where SQL Server would apply it to that subquery alone.
                    ' PERCENT and WITH TIES are not handled.
                    limit = tokens(NextSolid(tokens, i)).Text.Trim("("c, ")"c, " "c)
                    If limit.StartsWith("-") Then Throw New InvalidOperationException("A TOP N value may not be negative.")
                    tokens.RemoveRange(i, NextSolid(tokens, i) - i + 1)
                    Exit For
                End If
            End If
        Next
        Dim sql As String = Join(tokens)
        Return If(limit Is Nothing, sql, sql.TrimEnd & " LIMIT " & limit)
    End Function

    ''' <summary>DELETE TOP (n) FROM t [WHERE ...] deletes the first n rows that qualify.</summary>
    Private Shared Function DeleteTop(tokens As List(Of Token)) As String
        If Not tokens.Any(Function(t) t.Is("TOP")) Then Return Join(tokens)
        Dim sql As String = Top(tokens)
        Dim m As Match = Regex.Match(sql, "^\s*DELETE\s+FROM\s+(\S+)(.*?)\s+LIMIT\s+(\d+)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        Return "DELETE FROM " & m.Groups(1).Value & " WHERE rowid IN (SELECT rowid FROM " & m.Groups(1).Value & m.Groups(2).Value & " LIMIT " & m.Groups(3).Value & ")"
    End Function

    ''' <summary>CREATE TABLE without CLUSTERED, WITH (...) and ON [PRIMARY]; IDENTITY(1,1) as an
    ''' autoincrement key; character columns with SQL Server's collation.</summary>
    Private Shared Function CreateTable(sql As String) As String
        sql = Regex.Replace(sql, "\b(NON)?CLUSTERED\b", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bWITH\s*\([^)]*\)", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bON\s+\[?PRIMARY\]?", "", RegexOptions.IgnoreCase)
        If Regex.IsMatch(sql, "\bIDENTITY\s*\(", RegexOptions.IgnoreCase) Then
            ' The seed and increment are ignored, so numbering runs 1, 2, 3 as SQLite's
            ' AUTOINCREMENT does, where SQL Server starts at the seed and steps by the increment.
            ' The identity column also becomes the key, and any table-level PRIMARY KEY constraint
            ' is removed.
            sql = Regex.Replace(sql, "\[?\w+\]?\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, ",\s*CONSTRAINT\s+\S+\s+PRIMARY\s+KEY\s*\([^)]*\)", "", RegexOptions.IgnoreCase)
        End If
        Return AddCollation(sql)
    End Function

#End Region

End Class
