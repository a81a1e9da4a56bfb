Imports cydeLia
Imports elvaRen
Imports lorreTia
Imports Xunit

''' <summary>
''' Tests of commercial documents: building, posting and reading them, lot lines and the order lines
''' they satisfy, posting from delimited text, and the latest date and PDF of a type.
''' </summary>
Public Class DocumentosTests

    ''' <summary>
    ''' Field separator of the delimited-text calls; ChrW(255) closes a line in the lines string.
    ''' </summary>
    Private Const Sep As Char = ChrW(254)

    ''' <summary>
    ''' The seed rows are inserted only when DC01 is missing, so calling Api in every test does not
    ''' duplicate the customer or DA01. NovoPortes guards itself as well.
    ''' </summary>
    Private Shared Function Api() As ParkingApi
        StandIn.Connection()
        Dim dados As DataTable = StandIn.Sql("SELECT CODIGO FROM CLIENTES WHERE CODIGO = 'DC01'")
        If dados.Rows.Count = 0 Then
            ClientesTests.NovoCliente("DC01", "Documentos Lda", "509000001")
            ArtigosTests.NovoArtigo("DA01", "Lapis", ", IVA", ", 3")
            ArtigosTests.NovoPortes()
        End If
        Return New ParkingApi
    End Function

    Private Shared Function Linha(p As ParkingApi, artigo As String, quantidade As Double, preco As Double) As SbsDocumentoComercialLin
        ' Starts from the line that DocumentoAlocarLinha allocates, then sets line type 1,
        ' article, quantity and unit price.
        Dim ln As SbsDocumentoComercialLin = p.DocumentoAlocarLinha()
        ln.TipoLinha = 1
        ln.Artigo = artigo
        ln.Quantidade = quantidade
        ln.PrecoUnitario = preco
        Return ln
    End Function

    <Fact>
    Public Sub ADocumentBuiltLineByLineIsPostedNumberedAndReadBack()
        Using p As ParkingApi = Api()
            Dim doc As SbsDocumentoComercial = p.DocumentoAlocar()
            doc.DocHeader.Terceiro = "DC01"
            doc.DocHeader.Data = New Date(2026, 5, 4)
            Assert.Equal(EnumResultType.success, p.DocumentoAdicionarLinha(doc, Linha(p, "DA01", 2, 10)).Type)
            ' The carriage line is given in lower case with price -1. After posting, its code
            ' reads PORTES with its article name, and the carriage article's price of 4 lands in
            ' TotalOutros.
            Assert.Equal(EnumResultType.success, p.DocumentoAdicionarLinha(doc, Linha(p, "portes", 1, -1)).Type)
            Dim r As SbsResult = p.DocumentoInsert(doc)
            Assert.True(r.Type = EnumResultType.success, r.Message)
            ' The number is assigned on insert and written back into doc, which is why the later
            ' reads use doc.DocHeader.Numero.
            Assert.True(doc.DocHeader.Numero > 0)
            ' No type was set on the header, so ENC is the type the document takes.
            Assert.Equal("ENC", doc.DocHeader.TipoDocumento)
            Assert.Equal({"DA01", "PORTES"}, doc.DocLines.Select(Function(l) l.Artigo).ToArray)
            Assert.Equal({"Lapis", "Portes de envio"}, doc.DocLines.Select(Function(l) l.ArtigoDescricao).ToArray)
            Assert.Equal(20.0, doc.DocHeader.TotalMercadoria)
            Assert.Equal(4.0, doc.DocHeader.TotalOutros)
            ' 20 of goods plus 4 of carriage at the IVA factor 1.23 gives 24 × 1.23 = 29.52.
            Assert.Equal(29.52, doc.DocHeader.TotalDocumento, 6)

            ' DocumentoGet takes type, number, series and year, in that order.
            Dim lido As SbsDocumentoComercial = p.DocumentoGet("ENC", doc.DocHeader.Numero, "1", 2026)
            Assert.True(lido.Type = EnumResultType.success, lido.Message)
            Assert.Equal("DC01", lido.DocHeader.Terceiro)
            Assert.Equal(New Date(2026, 5, 4), lido.DocHeader.Data)
            Assert.Equal(2, lido.DocLines.Count)
            Assert.Equal(SbsDocumentoComercialLin.enumLineStatus.Gravada, lido.DocLines(0).Status)

            Dim falta As SbsDocumentoComercial = p.DocumentoGet("ENC", 99999, "1", 2026)
            Assert.Equal(EnumResultType.error, falta.Type)
            Assert.Contains("não existe", falta.Message)
            ' A Nothing document yields an error result rather than an exception.
            Assert.Equal(EnumResultType.error, p.DocumentoAdicionarLinha(Nothing, Linha(p, "DA01", 1, 1)).Type)
        End Using
    End Sub

    <Fact>
    Public Sub LotsPostedWithALineAreListedAsTheLinesThatSatisfyAnOrder()
        Using p As ParkingApi = Api(), d As New SbsDocumentos
            Dim enc As SbsDocumentoComercial = p.DocumentoAlocar()
            enc.DocHeader.Terceiro = "DC01"
            enc.DocHeader.Data = New Date(2026, 6, 1)
            p.DocumentoAdicionarLinha(enc, Linha(p, "DA01", 5, 10))
            Assert.Equal(EnumResultType.success, p.DocumentoInsert(enc).Type)
            StandIn.Sql("INSERT INTO U_VELVOVO_DOCGCLIN VALUES ('ENC', '1', @p0, 2026, 1, 5, 0, -1, 1)", enc.DocHeader.Numero)

            Dim guia As SbsDocumentoComercial = d.DocumentoAlocar()
            guia.DocHeader.TipoDocumento = "FT"
            guia.DocHeader.Terceiro = "DC01"
            guia.DocHeader.Data = New Date(2026, 6, 2)
            Dim ln As SbsDocumentoComercialLin = Linha(p, "DA01", 2, 10)
            ln.DocOriginalTipo = "ENC" : ln.DocOriginalSerie = "1" : ln.DocOriginalNumero = enc.DocHeader.Numero : ln.DocOriginalAno = 2026 : ln.DocOriginalLinha = 1
            d.DocumentoAdicionarLinha(guia, ln)
            Dim lote As SbsDocumentoComercialLoteLin = d.DocumentoAlocarLoteLinha()
            lote.CodigoLote = "9000123"
            lote.Artigo = "DA01"
            lote.Quantidade = 2
            ' LinhaComercial 1 ties the lot to the document's first line, and DataValidade is
            ' yyyyMMdd text.
            lote.LinhaComercial = 1
            lote.DataValidade = "20271231"
            Assert.Equal(EnumResultType.success, d.DocumentoAdicionarLoteLinha(guia, lote).Type)
            Dim r As SbsResult = d.DocumentoInsert(guia)
            Assert.True(r.Type = EnumResultType.success, r.Message)
            ' The check holds while no lot with a higher code exists.
            Assert.Equal(9000123L, d.LoteMaxCode())

            Dim lns As New SbsLinhasSatisfacao
            ' lns is filled in place: Linhas holds the FT that refers to the order, and Lotes
            ' holds the lot posted with it, in warehouse A1.
            Assert.Equal(EnumResultType.success, d.DocumentoLinhasQueSatisfazem("ENC", enc.DocHeader.Numero, "1", 2026, lns).Type)
            Assert.Equal({guia.DocHeader.Numero}, lns.Linhas.Select(Function(x) x.Numero).ToArray)
            Assert.Equal({"9000123"}, lns.Lotes.Select(Function(x) x.CodigoLote).ToArray)
            Assert.Equal("A1", lns.Lotes(0).Armazem)

            ' The posted document's lines come back without their origin, so the lines to satisfy
            ' are given as the caller built them.
            Dim satisfaz As New SbsDocumentoComercial
            satisfaz.DocLines.Add(ln)
            ' Satisfying 2 of the 5 ordered sets QTFABRICADA to 2 and ESTADO to 2, and takes the
            ' ENC line's QUANT from 5 down to 3.
            Assert.Equal(EnumResultType.success, d.DocumentoSatisfazerLinhas(satisfaz).Type)
            Dim fabrico As DataRow = StandIn.Sql("SELECT QTFABRICADA, ESTADO FROM U_VELVOVO_DOCGCLIN WHERE NNUMDOC = @p0", enc.DocHeader.Numero).Rows(0)
            Assert.Equal(2.0, fabrico("QTFABRICADA"))
            Assert.Equal(2, fabrico("ESTADO"))
            Assert.Equal(3.0, StandIn.Sql("SELECT QUANT FROM DOCGCLIN WHERE TPDOCUM = 'ENC' AND NNUMDOC = @p0", enc.DocHeader.Numero).Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub ADocumentIsPostedFromDelimitedText()
        Using p As ParkingApi = Api(), d As New SbsDocumentos
            ' The line fields are given in order, with "2,5" using a decimal comma.
            Dim linhas As String = String.Join(Sep, {"DA01", "", "Lapis azul", "2,5", "10", "4", ""}) & ChrW(255)
            ' The header gives type, series, a third field, the customer's NIF and the date as
            ' day-month-year. NIF 509000001 resolves to DC01.
            Dim r As SbsResult = p.DocumentoInsertEx(String.Join(Sep, {"ENC", "1", "1", "509000001", "07-05-2026"}), linhas)
            Assert.True(r.Type = EnumResultType.success, r.Message)
            ' On success, Message holds type|series|number|year, and the number is used to read
            ' the header back.
            Dim chave() As String = r.Message.Split("|"c)
            Assert.Equal({"ENC", "1", "2026"}, {chave(0), chave(1), chave(3)})
            Dim cab As DataRow = StandIn.Sql("SELECT TERCEIRO, TOTALDOC FROM DOCGCCAB WHERE TPDOC = 'ENC' AND NNUMDOC = @p0 AND ANO = 2026", CInt(chave(2))).Rows(0)
            Assert.Equal("DC01", cab("TERCEIRO"))
            Assert.Equal(9.0, cab("TOTALDOC"))

            ' An empty date field dates the document today, with no time.
            Dim cab12() As String = {"ENC", "1", "1", "DC01", "", "", "", "4700-001", "Braga", "Rua C", "Ana", "V-77"}
            ' dataDe reads DATA for the ENC whose number is in the result message, in the current
            ' year, because an empty date field dates the document today.
            Dim dataDe = Function(posto As SbsResult) CDate(StandIn.Sql("SELECT DATA FROM DOCGCCAB WHERE TPDOC = 'ENC' AND NNUMDOC = @p0 AND ANO = @p1", CInt(posto.Message.Split("|"c)(2)), Date.Today.Year).Rows(0)(0))
            Dim velvano As SbsResult = d.DocumentoInsertExVelvano(String.Join(Sep, cab12), linhas)
            Assert.True(velvano.Type = EnumResultType.success, velvano.Message)
            Assert.Equal(Date.Today, dataDe(velvano))
            Dim lions As SbsResult = d.DocumentoInsertExLions(String.Join(Sep, cab12), linhas)
            Assert.True(lions.Type = EnumResultType.success, lions.Message)
            Assert.Equal(Date.Today, dataDe(lions))
            ' Dropping the last field leaves 11, which DocumentoInsertExLions rejects.
            Assert.Contains("Numero de parametros inválido", d.DocumentoInsertExLions(String.Join(Sep, cab12.Take(11)), linhas).Message)

            Dim semCliente As SbsResult = p.DocumentoInsertEx(String.Join(Sep, {"ENC", "1", "1", "NAOHA", "07-05-2026"}), linhas)
            Assert.Equal(EnumResultType.error, semCliente.Type)
            Assert.Contains("Cliente não existe", semCliente.Message)
            ' Four header fields instead of five are rejected, and so is the unknown type XX. A
            ' line with two fields gets its own, accented message.
            Assert.Contains("Numero de parametros inválido", p.DocumentoInsertEx(String.Join(Sep, {"ENC", "1", "1", "DC01"}), linhas).Message)
            Assert.Contains("O tipo de documento XX não existe", p.DocumentoInsertEx(String.Join(Sep, {"XX", "1", "1", "DC01", "07-05-2026"}), linhas).Message)
            Assert.Contains("Número de parâmetros inválido", p.DocumentoInsertEx(String.Join(Sep, {"ENC", "1", "1", "DC01", "07-05-2026"}), "DA01" & Sep & "A1").Message)
        End Using
    End Sub

    <Fact>
    Public Sub TheLatestDateAndThePdfOfADocumentAreGiven()
        Using p As ParkingApi = Api(), d As New SbsDocumentos
            Dim doc As SbsDocumentoComercial = p.DocumentoAlocar()
            doc.DocHeader.TipoDocumento = "NC"
            doc.DocHeader.Terceiro = "DC01"
            doc.DocHeader.Data = New Date(2026, 7, 15)
            p.DocumentoAdicionarLinha(doc, Linha(p, "DA01", 1, 10))
            Assert.Equal(EnumResultType.success, p.DocumentoInsert(doc).Type)
            ' DocumentosUltimaData returns the latest date for type NC, series 1, as the Message
            ' text.
            Assert.Equal(New Date(2026, 7, 15), CDate(p.DocumentosUltimaData("NC", "1").Message))

            Dim pdf As SbsDocumentoComercialPdf = p.DocumentoPdfGet("NC", doc.DocHeader.Numero, 1, 2026)
            Assert.True(pdf.Type = EnumResultType.success, pdf.Message)
            ' The PDF name is type-series-number-year with the .PDF extension.
            Assert.Equal("NC-1-" & doc.DocHeader.Numero & "-2026.PDF", pdf.Name)
            Dim ficheiro As String = IO.Path.GetTempFileName
            ' DecodeFile writes the decoded bytes of Imagem to the temporary file. The file is
            ' then read as code page 1252 text and deleted before the asserts.
            d.DecodeFile(pdf.Imagem, ficheiro)
            Dim texto As String = Text.Encoding.GetEncoding(1252).GetString(IO.File.ReadAllBytes(ficheiro))
            IO.File.Delete(ficheiro)
            Assert.StartsWith("%PDF-", texto)
            Assert.Contains("Documento NC 1/" & doc.DocHeader.Numero & "/2026", texto)
            ' 10 × 1.23 = 12.30, written with a point as the decimal separator.
            Assert.Contains("Total 12.30", texto)

            ' An unknown number gives an error message saying the document does not exist.
            Assert.Contains("Não existe", p.DocumentoPdfGet("NC", 99999, 1, 2026).Message)
        End Using
    End Sub

End Class
