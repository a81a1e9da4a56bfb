' Stand-in for the kernel's report renderer (outside code that can't be had here): no report
' template is rendered. ExecutaMapa reads the documents queued in IMPRESSA for the user given in
' the parameter INF_UTILIZADOR, with their lines, from the database, and writes them with the
' text parameters as a plain one-page PDF to FicheiroDestino.

Imports System.Globalization
Imports System.IO
Imports System.Text

Public Class Result
    Public Tipo As Integer
    Public Mensagem As String = ""
End Class

Public Class Crystal2013

    Public Enum EnumDestino
        PDF
    End Enum

    Public Property Destino As EnumDestino
    Public Property MapaNome As String
    Public Property MapaPercurso As String
    Public Property FicheiroDestino As String
    Public Property SqlBaseDados As String
    Public Property SqlPassword As String
    Public Property SqlServidor As String
    Public Property SqlUser As String
    Public Property Parametros As DataTable

    Public Sub New()
        Parametros = New DataTable
        Parametros.Columns.Add("Parametro", GetType(String))
        Parametros.Columns.Add("vTexto", GetType(String))
        Parametros.Columns.Add("vNumero", GetType(Decimal))
    End Sub

    Public Function ExecutaMapa() As Result
        Dim res As New Result
        Try
            Dim cs As String = HelpDb.ConnectionString(SqlServidor, SqlBaseDados, SqlUser, SqlPassword)
            Dim user As String = ""
            Dim lines As New List(Of String)
            For Each p As DataRow In Parametros.Rows
                If p("Parametro") = "INF_UTILIZADOR" Then user = HelpDb.NotNull(p("vTexto"), "")
            Next
            Dim queue As DataTable = HelpDb.Query(cs, "SELECT TPDOC, SERIE, NUMERO, ANO FROM IMPRESSA WHERE UTILIZ = @p0 ORDER BY CHAVE", user)
            If queue.Rows.Count = 0 Then Throw New InvalidOperationException("Não há documentos a imprimir para " & user)
            For Each q As DataRow In queue.Rows
                Dim key() As Object = {q("TPDOC"), q("SERIE"), q("NUMERO"), q("ANO")}
                Dim cab As DataTable = HelpDb.Query(cs, "SELECT TERCEIRO, DATA, TOTALMERC, TOTALIVA, TOTALDOC FROM DOCGCCAB WHERE TPDOC = @p0 AND SERIE = @p1 AND NNUMDOC = @p2 AND ANO = @p3", key)
                If cab.Rows.Count = 0 Then Throw New InvalidOperationException(String.Format("Documento {0}-{1}-{2}-{3} não existe", key))
                Dim c As DataRow = cab.Rows(0)
                lines.Add(String.Format("Documento {0} {1}/{2}/{3}", key))
                lines.Add(String.Format("Cliente {0}   Data {1:dd-MM-yyyy}", c("TERCEIRO"), c("DATA")))
                For Each l As DataRow In HelpDb.Query(cs, "SELECT NUMLINHA, ARTIGO, DESCR, QUANT, PRUNIT, VALOR FROM DOCGCLIN WHERE TPDOCUM = @p0 AND SERIE = @p1 AND NNUMDOC = @p2 AND ANO = @p3 ORDER BY NUMLINHA", key).Rows
                    lines.Add(String.Format(CultureInfo.InvariantCulture, "{0}  {1}  {2}  {3:0.###} x {4:0.00} = {5:0.00}", l("NUMLINHA"), l("ARTIGO"), l("DESCR"), l("QUANT"), l("PRUNIT"), l("VALOR")))
                Next
                lines.Add(String.Format(CultureInfo.InvariantCulture, "Mercadoria {0:0.00}   IVA {1:0.00}   Total {2:0.00}", c("TOTALMERC"), c("TOTALIVA"), c("TOTALDOC")))
            Next
            For Each p As DataRow In Parametros.Rows
                If Not IsDBNull(p("vTexto")) AndAlso p("Parametro") = "INF_CERTIFICATE" Then lines.Add(p("vTexto"))
            Next
            File.WriteAllBytes(FicheiroDestino, Pdf(lines))
        Catch ex As Exception
            res.Tipo = 1
            res.Mensagem = ex.Message
        End Try
        Return res
    End Function

    ''' <summary>A one-page PDF with one text line per entry, Helvetica, WinAnsi text.</summary>
    Private Shared Function Pdf(lines As List(Of String)) As Byte()
        Dim text As New StringBuilder("BT /F1 10 Tf 40 800 Td 14 TL" & vbLf)
        For Each l As String In lines
            text.Append("(" & l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '" & vbLf)
        Next
        text.Append("ET")
        Dim enc As Encoding = Encoding.GetEncoding(1252)
        Dim objs() As String = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & enc.GetByteCount(text.ToString) & " >>" & vbLf & "stream" & vbLf & text.ToString & vbLf & "endstream"}
        Dim ms As New MemoryStream
        Dim write = Sub(s As String)
                        Dim b() As Byte = enc.GetBytes(s)
                        ms.Write(b, 0, b.Length)
                    End Sub
        write("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Long)
        For i As Integer = 0 To objs.Length - 1
            offsets.Add(ms.Position)
            write((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref As Long = ms.Position
        write("xref" & vbLf & "0 " & (objs.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o As Long In offsets
            write(o.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        write("trailer" & vbLf & "<< /Size " & (objs.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return ms.ToArray
    End Function

End Class
