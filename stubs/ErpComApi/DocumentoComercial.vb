' ERP API stand-in: a commercial document (DOCGCCAB, DOCGCLIN, LOTEMOVS), its header, lines and
' lots. See Sessao.vb.

Imports System.Globalization
Imports System.Security.Cryptography

''' <summary>The document's header; what the API computes is read back after Inserir or Ler.</summary>
Public Class CabecalhoDoc
    Private mData As Date = Today
    Public Property Data As Object
        Get
            Return mData
        End Get
        Set(value As Object)
            mData = CDate(value)
        End Set
    End Property
    Public Property IVAIncluido As Integer
    Public Property TipoDocumento As String = ""
    Public Property Serie As String = ""
    Public Property Sector As String = ""
    Public Property Terceiro As String = ""
    Public Property DescontoCabecalho As Double
    Public Property Observacoes As String = ""
    Public Property Processo As String = ""
    Public Property RegimeIva As String = ""
    Public Property TipoPreco As Integer
    Public Property NomeVd As String = ""
    Public Property LocalidadeVd As String = ""
    Public Property MoradaVd As String = ""
    Public Property MoradaVd2 As String = ""
    Public Property CodigoPostalVd As String = ""
    Public Property NumeroContribuinte As String = ""
    Public Property VossoNoDocumento As String = ""
    Public Property CodigoPostalDescarga As String = ""
    Public Property MoradaDescarga As String = ""
    Public Property LocalDescarga As String = ""
    Public Property PaisDescarga As String = ""
    Public Property DataDescarga As String = ""
    Public Property ModoExpedicao As String = ""
    Public Property ModoDePagamento As String = ""
    Public Property OndeEnviarDoc As String = ""
    Public Property OndeEntregarDoc As String = ""
    Public Property OndeCobrar As String = ""
    Public Property Matricula As String = ""
    Public Property Ano As Integer
    Public Property NossoNoDocumento As Integer
    Public Property NumeroViasEmitidas As Integer
    Public Property Liquidado As Integer
    Public Property Convertido As Integer
    Public Property DescontoCabValor As Double
    Public Property DescontoLinhas As Double
    Public Property TotalMercadoria As Double
    Public Property TotalOutros As Double
    Public Property TotalIva As Double
    Public Property TotalDocumento As Double
End Class

''' <summary>A line of a document.</summary>
<ComVisible(True), ProgId("SAGEBGCOAPI10.DocumentosGcLin")>
Public Class DocumentosGcLin
    Public Property TipoDeLinha As Integer = 1
    Public Property Artigo As String = ""
    Public Property Armazem As String = ""
    Public Property Descricao As String = ""
    Public Property PrecoUnitario As Double
    Public Property TaxaDesconto As Double
    Public Property Desconto As String = ""
    Public Property Quantidade As Double
    Public Property QuantidadeOrigem As Double
    Public Property Reserva As Double
    Public Property OrAno As Integer
    Public Property OrDoc As String = ""
    Public Property OrSerie As String = ""
    Public Property OrNum As Integer
    Public Property LinhaOriginal As Integer
    Public Property NumeroDaLinha As Integer
    Public Property TaxaIva As Double
    Public Property ValorDescontoLinha As Double
    Public Property Valor As Double
    Public Property IvaLinhas As Double
    Friend Function Copia() As DocumentosGcLin
        Return DirectCast(MemberwiseClone(), DocumentosGcLin)
    End Function
End Class

Public Class CamposLote
    Public Property CodigoLote As String = ""
    Public Property Artigo As String = ""
    Public Property VossoLote As String = ""
    Public Property Armazem As String = ""
    Public Property DataEntrada As String = ""
    Public Property Fornecedor As String = ""
    Public Property DataValidade As String = ""
End Class

''' <summary>A lot moved by a line of the document, tied to it by NumeroLinhaDocComercial.</summary>
<ComVisible(True), ProgId("SAGEBGCOAPI10.LotesLinha")>
Public Class LotesLinha
    Public ReadOnly Property Campos As New CamposLote
    Public Property QuantidadeMovimentada As Double
    Public Property NumeroLinhaDocComercial As Integer
End Class

''' <summary>The lines of a document, numbered from 1.</summary>
Public Class LinhasDoc
    Friend ReadOnly Lista As New List(Of DocumentosGcLin)
    Default Public ReadOnly Property Item(indice As Integer) As DocumentosGcLin
        Get
            Return Lista(indice - 1)
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return Lista.Count
        End Get
    End Property
End Class

<ComVisible(True), ProgId("SAGEBGCOAPI10.DocumentoComercial")>
Public Class DocumentoComercial

    Private Shared ReadOnly MapaCab(,) As String = {
        {"TipoDocumento", "TPDOC"}, {"Serie", "SERIE"}, {"NossoNoDocumento", "NNUMDOC"}, {"Ano", "ANO"}, {"Data", "DATA"}, {"Terceiro", "TERCEIRO"},
        {"Sector", "SECTOR"}, {"NumeroContribuinte", "NCONTRIB"}, {"VossoNoDocumento", "VNUMDOC"}, {"NumeroViasEmitidas", "NVIAS"},
        {"IVAIncluido", "IVAINCL"}, {"RegimeIva", "REGIVA"}, {"TipoPreco", "TPPRECO"}, {"DescontoCabecalho", "DESCCAB"}, {"DescontoCabValor", "DESCCABVAL"},
        {"DescontoLinhas", "DESCLIN"}, {"Observacoes", "OBSERV"}, {"Processo", "PROCESSO"}, {"NomeVd", "NOMEVD"}, {"MoradaVd", "MORADAVD"},
        {"MoradaVd2", "MORADA2VD"}, {"LocalidadeVd", "LOCALVD"}, {"CodigoPostalVd", "CDPOSTALVD"}, {"MoradaDescarga", "MORADADESC"},
        {"LocalDescarga", "LOCALDESC"}, {"CodigoPostalDescarga", "CDPOSTALDESC"}, {"PaisDescarga", "PAISDESC"}, {"ModoExpedicao", "MODOEXP"},
        {"ModoDePagamento", "MODOPAG"}, {"OndeEnviarDoc", "ONDEENVIAR"}, {"OndeEntregarDoc", "ONDEENTREGAR"}, {"OndeCobrar", "ONDECOBRAR"},
        {"Matricula", "MATRICULA"}, {"Liquidado", "LIQUIDADO"}, {"Convertido", "CONVERTIDO"}, {"TotalMercadoria", "TOTALMERC"},
        {"TotalIva", "TOTALIVA"}, {"TotalOutros", "TOTALOUTROS"}, {"TotalDocumento", "TOTALDOC"}}
    Private Shared ReadOnly MapaLin(,) As String = {
        {"NumeroDaLinha", "NUMLINHA"}, {"TipoDeLinha", "TIPOLIN"}, {"Armazem", "ARMAZEM"}, {"Artigo", "ARTIGO"}, {"Descricao", "DESCR"},
        {"Quantidade", "QUANT"}, {"QuantidadeOrigem", "QTDORIG"}, {"Reserva", "QTDRES"}, {"PrecoUnitario", "PRUNIT"}, {"TaxaDesconto", "TAXADESC"},
        {"Desconto", "DESCONTO"}, {"ValorDescontoLinha", "VALDESC"}, {"TaxaIva", "TAXAIVA"}, {"IvaLinhas", "VALIVA"}, {"Valor", "VALOR"},
        {"OrDoc", "ORDOC"}, {"OrSerie", "ORSERIE"}, {"OrNum", "ORNUM"}, {"OrAno", "ORANO"}, {"LinhaOriginal", "ORLIN"}}

    Private ReadOnly mLotes As New List(Of LotesLinha)
    Private mMensagem As String = ""

    Public ReadOnly Property Cab As New CabecalhoDoc
    Public ReadOnly Property Linhas As New LinhasDoc
    Public Property Origem As Integer

    ''' <summary>True when the document's type is one the tax authority certifies (TPDOC.CERTIFICADO).</summary>
    Public ReadOnly Property IsDocumentoCertificacao As Boolean
        Get
            Dim dt As DataTable = Sessao.Query("SELECT CERTIFICADO FROM TPDOC WHERE CODIGO = @p0", Cab.TipoDocumento)
            Return dt.Rows.Count > 0 AndAlso CInt(dt.Rows(0)(0)) <> 0
        End Get
    End Property

    Public Function UltimaMensagem() As String
        Return mMensagem
    End Function

    ''' <summary>Loads a document and its lines; 0 when it exists.</summary>
    Public Function Ler(tipo As String, numero As Integer, serie As String, ano As Integer) As Integer
        Return Sessao.Executa(mMensagem, Sub()
                           Dim cab As DataTable = Sessao.Query("SELECT * FROM DOCGCCAB WHERE TPDOC = @p0 AND SERIE = @p1 AND NNUMDOC = @p2 AND ANO = @p3", tipo, serie, numero, ano)
                           If cab.Rows.Count = 0 Then Throw New InvalidOperationException(String.Format("O documento {0} {1}/{2}/{3} não existe.", tipo, serie, numero, ano))
                           Sessao.Carregar(Me.Cab, cab.Rows(0), MapaCab)
                           Linhas.Lista.Clear()
                           For Each row As DataRow In Sessao.Query("SELECT * FROM DOCGCLIN WHERE TPDOCUM = @p0 AND SERIE = @p1 AND NNUMDOC = @p2 AND ANO = @p3 ORDER BY NUMLINHA", tipo, serie, numero, ano).Rows
                               Dim lin As New DocumentosGcLin
                               Sessao.Carregar(lin, row, MapaLin)
                               Linhas.Lista.Add(lin)
                           Next
                       End Sub)
    End Function

    ''' <summary>Loads the document just inserted, by year, type, series and number.</summary>
    Public Function Finalizar(ano As Integer, tipo As String, serie As String, numero As Integer) As Integer
        Return Ler(tipo, numero, serie, ano)
    End Function

    ''' <summary>Checks the header as Inserir does: 0 when the document's type and its third party exist.</summary>
    Public Function Validar() As Integer
        Return Sessao.Executa(mMensagem, Sub() LerTerceiro(""))
    End Function

    ''' <summary>The entity of the document's type (TPDOC.ENTIDADE, 1 for a supplier) and in nif the
    ''' tax number of its third party; throws the ERP's message when either does not exist.</summary>
    Private Function LerTerceiro(ByRef nif As String) As Integer
        Dim tipo As DataTable = Sessao.Query("SELECT ENTIDADE FROM TPDOC WHERE CODIGO = @p0", Cab.TipoDocumento)
        If tipo.Rows.Count = 0 Then Throw New InvalidOperationException("O tipo de documento " & Cab.TipoDocumento & " não existe.")
        Dim entidade As Integer = CInt(tipo.Rows(0)(0))
        Dim terceiro As DataTable = Sessao.Query("SELECT NCONTRIB FROM " & If(entidade = 1, "FORNEC", "CLIENTES") & " WHERE CODIGO = @p0", Cab.Terceiro)
        If terceiro.Rows.Count = 0 Then Throw New InvalidOperationException("A entidade " & Cab.Terceiro & " não existe.")
        nif = terceiro.Rows(0)(0).ToString
        Return entidade
    End Function

    ''' <summary>Fills a line's description, price and VAT rate from its article.</summary>
    Public Function SugereValoresLin(lin As DocumentosGcLin, ParamArray opcoes() As Boolean) As Integer
        Return Sessao.Executa(mMensagem, Sub()
                           If lin.Artigo = "" Then Return
                           Dim art As DataTable = Sessao.Query("SELECT * FROM ARTIGOS WHERE CODIGO = @p0", lin.Artigo)
                           If art.Rows.Count = 0 Then Throw New InvalidOperationException("O artigo " & lin.Artigo & " não existe.")
                           Dim a As DataRow = art.Rows(0)
                           lin.Descricao = a("NOME").ToString
                           Dim nivel As String = If(Cab.TipoPreco = 2, "PVAL", If(Cab.TipoPreco = 3, "PVP3_", "PVP"))
                           lin.PrecoUnitario = CDbl(a(nivel & If(Cab.IVAIncluido <> 0, If(nivel = "PVP3_", "COM_IVA", "CIVA"), If(nivel = "PVP3_", "SEM_IVA", "SIVA"))))
                           lin.TaxaIva = TaxaIva(CInt(a("IVA")))
                       End Sub)
    End Function

    Private Function TaxaIva(codigo As Integer) As Double
        Dim regime As String = If(Cab.RegimeIva <> "", Cab.RegimeIva, New ParametrosAplicacao().RegIvaNacional)
        Dim dt As DataTable = Sessao.Query("SELECT * FROM RGIVA WHERE CODIGO = @p0", regime)
        If dt.Rows.Count = 0 OrElse codigo < 1 OrElse codigo > 4 Then Return 0
        Return CDbl(dt.Rows(0)("TX" & codigo))
    End Function

    ''' <summary>Adds a copy of the line, numbered after the last one; returns its number.</summary>
    Public Function AdicionaLinha(lin As DocumentosGcLin) As Integer
        Dim copia As DocumentosGcLin = lin.Copia()
        copia.NumeroDaLinha = Linhas.Count + 1
        Linhas.Lista.Add(copia)
        Return copia.NumeroDaLinha
    End Function

    Public Function AdicionaLote(lote As LotesLinha) As Integer
        mLotes.Add(lote)
        Return mLotes.Count
    End Function

    ''' <summary>Numbers the document in its type, series and year, computes its totals and writes it.</summary>
    Public Function Inserir() As Integer
        Return Sessao.Executa(mMensagem, Sub()
                           Dim nif As String = ""
                           Dim entidade As Integer = LerTerceiro(nif)
                           If Cab.NumeroContribuinte = "" Then Cab.NumeroContribuinte = nif
                           Totaliza()
                           Cab.Ano = CDate(Cab.Data).Year
                           Cab.NossoNoDocumento = CInt(Sessao.Query("SELECT COALESCE(MAX(NNUMDOC), 0) + 1 FROM DOCGCCAB WHERE TPDOC = @p0 AND SERIE = @p1 AND ANO = @p2", Cab.TipoDocumento, Cab.Serie, Cab.Ano).Rows(0)(0))
                           Dim hash As String
                           Using sha As SHA1 = SHA1.Create()
                               hash = Convert.ToBase64String(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(String.Format(CultureInfo.InvariantCulture, "{0};{1};{2};{3:yyyy-MM-dd};{4:0.00}", Cab.TipoDocumento, Cab.Serie, Cab.NossoNoDocumento, Cab.Data, Cab.TotalDocumento))))
                           End Using
                           Sessao.Inserir("DOCGCCAB", Cab, MapaCab, "TPTERC", entidade, "DATENEW", Now, "DATEUPD", Now, "HASHSIGN", hash)
                           For Each lin As DocumentosGcLin In Linhas.Lista
                               Sessao.Inserir("DOCGCLIN", lin, MapaLin, "TPDOCUM", Cab.TipoDocumento, "SERIE", Cab.Serie, "NNUMDOC", Cab.NossoNoDocumento, "ANO", Cab.Ano, "DATA", Cab.Data, "LINANU", 0)
                           Next
                           For Each l As LotesLinha In mLotes
                               Sessao.Query("INSERT INTO LOTEMOVS (TPDOCUM, SERIE, NNUMDOC, ANO, NUMLINHA, ARMAZEM, ARTIGO, CODLOT, DATA, QUANT, VOSSLOTE, VALIDADE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)",
                                            Cab.TipoDocumento, Cab.Serie, Cab.NossoNoDocumento, Cab.Ano, l.NumeroLinhaDocComercial, l.Campos.Armazem, l.Campos.Artigo, l.Campos.CodigoLote,
                                            If(l.Campos.DataEntrada = "", Cab.Data, CDate(l.Campos.DataEntrada)), l.QuantidadeMovimentada, l.Campos.VossoLote,
                                            If(l.Campos.DataValidade = "", DBNull.Value, Date.ParseExact(l.Campos.DataValidade, "dd-MM-yyyy", CultureInfo.InvariantCulture)))
                           Next
                       End Sub)
    End Function

    ''' <summary>Line values (net of line discount, VAT) and the document's totals after its header discount.</summary>
    Private Sub Totaliza()
        Dim merc, outros, iva, descLin As Double
        For Each lin As DocumentosGcLin In Linhas.Lista
            Dim bruto As Double = Math.Round(lin.Quantidade * lin.PrecoUnitario, 2)
            lin.ValorDescontoLinha = Math.Round(bruto * lin.TaxaDesconto / 100, 2)
            lin.Valor = bruto - lin.ValorDescontoLinha
            lin.IvaLinhas = Math.Round(If(Cab.IVAIncluido <> 0, lin.Valor - lin.Valor / (1 + lin.TaxaIva / 100), lin.Valor * lin.TaxaIva / 100), 2)
            Dim base As Double = If(Cab.IVAIncluido <> 0, lin.Valor - lin.IvaLinhas, lin.Valor)
            If lin.TipoDeLinha = 2 Then outros += base Else merc += base
            iva += lin.IvaLinhas
            descLin += lin.ValorDescontoLinha
        Next
        Dim fator As Double = 1 - Cab.DescontoCabecalho / 100
        Cab.TotalMercadoria = Math.Round(merc, 2)
        Cab.TotalOutros = Math.Round(outros, 2)
        Cab.DescontoLinhas = Math.Round(descLin, 2)
        Cab.DescontoCabValor = Math.Round((merc + outros) * (1 - fator), 2)
        Cab.TotalIva = Math.Round(iva * fator, 2)
        Cab.TotalDocumento = Math.Round((merc + outros) * fator + Cab.TotalIva, 2)
    End Sub

End Class
