' SQL Server stand-in: one client connection speaking TDS 7.4 (PRELOGIN without encryption,
' LOGIN7, SQL batches, RPC calls of sp_executesql and of stored procedures by name).
' It accepts any login: the user and password are not checked.

Imports System.IO
Imports System.Net.Sockets

''' <summary>A column of a result: its name and the TDS type it is sent as.</summary>
Public Class ResultColumn
    Public Name As String
    Public Kind As ColumnKind
End Class

Public Enum ColumnKind
    Int16
    Int32
    Int64
    Float
    Bit
    DateTime
    Binary
    Text
End Enum

''' <summary>What one statement gave: rows with their columns, a row count, or an error.</summary>
Public Class StatementResult
    Public Columns As List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public Count As Long = -1
    Public CurCmd As Integer
    Public ErrorMessage As String
End Class

Public Class TdsSession

    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private ReadOnly mDb As Database

    Public Sub New(client As TcpClient, db As Database)
        mClient = client
        mStream = client.GetStream()
        mDb = db
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer
                Dim body() As Byte = ReadMessage(type)
                If body Is Nothing Then Exit Do
                Select Case type
                    Case &H12
                        ' The same fixed pre-login reply goes out whatever the client sent, with
                        ' no server version in it; SQL Server's reply carries its version and
                        ' answers each option the client offered.
                        Send({&H1, &H0, &H6, &H0, &H1, &HFF, &H2})
                    Case &H10
                        Send(LoginReply())
                    Case &H1
                        Dim skip As Integer = BitConverter.ToInt32(body, 0)
                        Send(Reply(mDb.Execute(Encoding.Unicode.GetString(body, skip, body.Length - skip), New Dictionary(Of String, Object))))
                    Case &H3
                        Send(Reply(Rpc(body)))
                    Case Else
                        ' Other request types, such as the transaction manager requests SqlClient
                        ' sends for BeginTransaction and the attention that cancels a running
                        ' command, get an error reply here, while SQL Server carries them out.
                        Send(Reply({New StatementResult With {.ErrorMessage = "Request type " & type & " is not supported."}}.ToList))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            mClient.Close()
        End Try
    End Sub

    ''' <summary>Reads one message, packet after packet until end of message; Nothing at end of stream.</summary>
    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim body As New MemoryStream
        Do
            Dim header() As Byte = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim payload() As Byte = ReadExactly(header(2) * 256 + header(3) - 8)
            If payload Is Nothing Then Return Nothing
            body.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then Return body.ToArray
        Loop
    End Function

    Private Function ReadExactly(n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got As Integer = 0
        While got < n
            Dim r As Integer = mStream.Read(buf, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return buf
    End Function

    Private Sub Send(data() As Byte)
        Const size As Integer = 4096
        Dim offset As Integer = 0
        Do
            Dim len As Integer = Math.Min(size - 8, data.Length - offset)
            Dim last As Boolean = offset + len >= data.Length
            Dim packet(len + 7) As Byte
            packet(0) = &H4
            packet(1) = If(last, 1, 0)
            packet(2) = CByte((len + 8) >> 8)
            packet(3) = CByte((len + 8) And &HFF)
            packet(6) = 1
            Array.Copy(data, offset, packet, 8, len)
            mStream.Write(packet, 0, packet.Length)
            offset += len
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Only a collation change, the login acknowledgment and DONE are sent; SQL Server also reports
    ''' the database, language and packet size in effect after login.
    ''' </summary>
    Private Function LoginReply() As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        Dim name() As Byte = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.Write(CByte(&HAD)) : w.Write(CShort(1 + 4 + 1 + name.Length + 4)) : w.Write(CByte(1))
        w.Write(New Byte() {&H74, &H0, &H0, &H4}) : w.Write(CByte(name.Length \ 2)) : w.Write(name)
        w.Write(New Byte() {&HB, &H0, &HB, &HB8})
        w.Write(Done(0, 0, 0))
        Return ms.ToArray
    End Function

    Private Shared Function Done(status As Integer, curCmd As Integer, count As Long) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(&HFD)) : w.Write(CShort(status)) : w.Write(CShort(curCmd)) : w.Write(count)
        Return ms.ToArray
    End Function

#Region "RPC"

    Private Function Rpc(body() As Byte) As List(Of StatementResult)
        Dim r As New BinaryReader(New MemoryStream(body))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLen As Integer = r.ReadUInt16()
        Dim procName As String = Nothing
        ' A procedure given by number is taken as sp_executesql whatever the number is, while SQL
        ' Server runs the system procedure that number names.
        If nameLen = &HFFFF Then
            r.ReadUInt16()
        Else
            procName = Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2))
        End If
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim pname As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            ' The parameter's status flags are skipped, so output parameters never get values
            ' back, and no return status is sent either; SQL Server sends both after a procedure
            ' call.
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(pname, ReadValue(r)))
        End While
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If procName Is Nothing Then
            For Each p In values.Skip(2)
                params(p.Key) = p.Value
            Next
            Return mDb.Execute(CStr(values(0).Value), params)
        End If
        For Each p In values
            params(p.Key) = p.Value
        Next
        Return mDb.ExecuteProcedure(procName, params)
    End Function

    ''' <summary>Reads a parameter's TYPE_INFO and value; NULL gives DBNull.</summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type As Integer = r.ReadByte()
        Select Case type
            Case &HE7, &HA7, &HAF, &HEF, &HA5, &HAD
                Dim maxLen As Integer = r.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5)
                Dim data() As Byte
                If maxLen = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim len As Integer = r.ReadUInt16()
                    data = If(len = &HFFFF, Nothing, r.ReadBytes(len))
                End If
                If data Is Nothing Then Return DBNull.Value
                Select Case type
                    Case &HA5, &HAD : Return data
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(data)
                    Case Else : Return Encoding.GetEncoding(1252).GetString(data)
                End Select
            Case &H63
                r.ReadInt32() : r.ReadBytes(5)
                Dim len As Integer = r.ReadInt32()
                If len < 0 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(len))
            Case &H26, &H6D, &H68, &H6F, &H24
                r.ReadByte()
                Dim len As Integer = r.ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim data() As Byte = r.ReadBytes(len)
                Select Case type
                    Case &H26
                        Select Case len
                            Case 1 : Return CLng(data(0))
                            Case 2 : Return CLng(BitConverter.ToInt16(data, 0))
                            Case 4 : Return CLng(BitConverter.ToInt32(data, 0))
                            Case Else : Return BitConverter.ToInt64(data, 0)
                        End Select
                    Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
                    Case &H68 : Return CLng(If(data(0) = 0, 0, 1))
                    Case &H24 : Return New Guid(data).ToString
                    Case Else
                        If len = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3))
                End Select
            Case &H6A, &H6C
                r.ReadByte() : r.ReadByte()
                Dim scale As Integer = r.ReadByte()
                Dim len As Integer = r.ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim sign As Integer = r.ReadByte()
                Dim mag() As Byte = r.ReadBytes(len - 1)
                Dim v As Decimal = 0
                For i As Integer = mag.Length - 1 To 0 Step -1
                    v = v * 256 + mag(i)
                Next
                ' Decimal and numeric parameters become Double here, losing any digits beyond
                ' Double's precision, where SQL Server keeps them exact.
                Return CDbl(If(sign = 1, v, -v) / CDec(Math.Pow(10, scale)))
            Case Else
                Throw New NotSupportedException("Parameter type " & type & " is not supported.")
        End Select
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Return ms.ToArray
            ms.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

#End Region

#Region "Results"

    Private Shared Function Reply(results As List(Of StatementResult)) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        If results.Count = 0 Then results.Add(New StatementResult)
        For i As Integer = 0 To results.Count - 1
            Dim res As StatementResult = results(i)
            Dim more As Integer = If(i < results.Count - 1, 1, 0)
            If res.ErrorMessage IsNot Nothing Then
                WriteError(w, res.ErrorMessage)
                w.Write(Done(more Or 2, 0, 0))
            ElseIf res.Columns IsNot Nothing Then
                WriteColumns(w, res.Columns)
                For Each row As Object() In res.Rows
                    w.Write(CByte(&HD1))
                    For c As Integer = 0 To row.Length - 1
                        WriteValue(w, res.Columns(c).Kind, row(c))
                    Next
                Next
                w.Write(Done(more Or &H10, &HC1, res.Rows.Count))
            ElseIf res.Count >= 0 Then
                w.Write(Done(more Or &H10, res.CurCmd, res.Count))
            Else
                w.Write(Done(more, 0, 0))
            End If
        Next
        Return ms.ToArray
    End Function

    Private Shared Sub WriteError(w As BinaryWriter, message As String)
        Dim msg() As Byte = Encoding.Unicode.GetBytes(message)
        Dim server() As Byte = Encoding.Unicode.GetBytes("stand-in")
        w.Write(CByte(&HAA))
        w.Write(CShort(4 + 1 + 1 + 2 + msg.Length + 1 + server.Length + 1 + 4))
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CShort(msg.Length \ 2)) : w.Write(msg)
        w.Write(CByte(server.Length \ 2)) : w.Write(server)
        w.Write(CByte(0)) : w.Write(1)
    End Sub

    Private Shared Sub WriteColumns(w As BinaryWriter, columns As List(Of ResultColumn))
        w.Write(CByte(&H81)) : w.Write(CShort(columns.Count))
        For Each c As ResultColumn In columns
            w.Write(0) : w.Write(CShort(1))
            Select Case c.Kind
                Case ColumnKind.Int16 : w.Write(New Byte() {&H26, 2})
                Case ColumnKind.Int32 : w.Write(New Byte() {&H26, 4})
                Case ColumnKind.Int64 : w.Write(New Byte() {&H26, 8})
                Case ColumnKind.Float : w.Write(New Byte() {&H6D, 8})
                Case ColumnKind.Bit : w.Write(New Byte() {&H68, 1})
                Case ColumnKind.DateTime : w.Write(New Byte() {&H6F, 8})
                Case ColumnKind.Binary : w.Write(New Byte() {&HA5, &H40, &H1F})
                Case Else : w.Write(New Byte() {&HE7, &H40, &H1F}) : w.Write(Collation)
            End Select
            Dim name() As Byte = Encoding.Unicode.GetBytes(c.Name)
            w.Write(CByte(name.Length \ 2)) : w.Write(name)
        Next
    End Sub

    Private Shared Sub WriteValue(w As BinaryWriter, kind As ColumnKind, v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse IsDBNull(v)
        Select Case kind
            Case ColumnKind.Text, ColumnKind.Binary
                If isNull Then w.Write(&HFFFFUS) : Return
                Dim data() As Byte = If(kind = ColumnKind.Binary AndAlso TypeOf v Is Byte(), v, Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                w.Write(CUShort(data.Length)) : w.Write(data)
            Case Else
                If isNull Then w.Write(CByte(0)) : Return
                Select Case kind
                    Case ColumnKind.Int16 : w.Write(CByte(2)) : w.Write(Convert.ToInt16(v))
                    Case ColumnKind.Int32 : w.Write(CByte(4)) : w.Write(Convert.ToInt32(v))
                    Case ColumnKind.Int64 : w.Write(CByte(8)) : w.Write(Convert.ToInt64(v))
                    Case ColumnKind.Float : w.Write(CByte(8)) : w.Write(Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture))
                    Case ColumnKind.Bit : w.Write(CByte(1)) : w.Write(CByte(If(Convert.ToInt64(v) <> 0, 1, 0)))
                    Case ColumnKind.DateTime
                        Dim d As Date = v
                        w.Write(CByte(8)) : w.Write((d.Date - New Date(1900, 1, 1)).Days) : w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                End Select
        End Select
    End Sub

#End Region

End Class
