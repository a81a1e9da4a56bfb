Imports cydeLia
Imports elvaRen
Imports lorreTia
Imports Xunit

''' <summary>
''' Tests of article, family, structure, tax, price, stock and manufacture-order reads. Each test
''' seeds its own rows through StandIn.Sql, then calls ParkingApi, SbsArtigos or SbsUtilities and
''' checks the values that come back.
''' </summary>
Public Class ArtigosTests

    ''' <summary>
    ''' Sets up the test connection with StandIn.Connection, then returns a fresh ParkingApi that
    ''' the caller disposes through Using.
    ''' </summary>
    Private Shared Function Api() As ParkingApi
        StandIn.Connection()
        Return New ParkingApi
    End Function

    ''' <summary>
    ''' colunas and valores are spliced into the SQL text as they stand, so each must begin with a
    ''' comma and list the same number of items, for example ", IVA, FAMILIA" with ", 3, '10'".
    ''' Every article gets PVPSIVA 10 and PVPCIVA 12.3, and the price asserts below rely on those
    ''' two values.
    ''' </summary>
    Friend Shared Sub NovoArtigo(codigo As String, nome As String, Optional colunas As String = "", Optional valores As String = "")
        StandIn.Sql("INSERT INTO ARTIGOS (CODIGO, NOME, PVPSIVA, PVPCIVA" & colunas & ") VALUES (@p0, @p1, 10, 12.3" & valores & ")", codigo, nome)
    End Sub

    ''' <summary>The article that ArtPortes names, once.</summary>
    Friend Shared Sub NovoPortes()
        ' The NOT EXISTS guard lets ArtigosTests and DocumentosTests both call this without
        ' creating a second PORTES row. The article carries ARTOUDES -1, IVA code 3 and PVPSIVA 4.
        StandIn.Sql("INSERT INTO ARTIGOS (CODIGO, NOME, ARTOUDES, IVA, PVPSIVA) SELECT 'PORTES', 'Portes de envio', -1, 3, 4 WHERE NOT EXISTS (SELECT 1 FROM ARTIGOS WHERE CODIGO = 'PORTES')")
    End Sub

    <Fact>
    Public Sub AnArticleIsLookedUpByCodeAndTheCarriageArticleBySetting()
        NovoArtigo("LKA1", "Parafuso", ", IVA, FAMILIA", ", 3, '10'")
        NovoPortes()
        ' ArtigoPortesGet is reached through SbsArtigos and resolves to the PORTES row that
        ' NovoPortes inserted, which is why its name is asserted.
        Using p As ParkingApi = Api(), a As New SbsArtigos
            Dim art As SbsArtigo = p.ArtigoGet("LKA1")
            Assert.Equal(EnumResultType.success, art.Type)
            Assert.Equal("Parafuso", art.Nome)
            ' The 10.0 is the PVPSIVA that NovoArtigo gives every article.
            Assert.Equal(10.0, art.Pvp1SemIva)
            Assert.Equal("Portes de envio", a.ArtigoPortesGet().Nome)
            ' An unknown code comes back as an SbsArtigo whose Type is error, rather than as
            ' Nothing or an exception.
            Assert.Equal(EnumResultType.error, p.ArtigoGet("NAOHA").Type)
        End Using
    End Sub

    <Fact>
    Public Sub ArticlesAreListedAndFollowedByRowversion()
        Using p As ParkingApi = Api(), a As New SbsArtigos
            ' Only LS01 is flagged ARTOUDES -1, while all three are flagged WEB -1. The descriptor
            ' asserts further down depend on that split.
            NovoArtigo("LS01", "Um", ", ARTOUDES, WEB", ", -1, -1")
            NovoArtigo("LS02", "Dois", ", WEB", ", -1")
            NovoArtigo("LS03", "Tres XYZ", ", WEB", ", -1")
            ' The start code is exclusive and the second argument caps the page, so after LS01
            ' with a cap of 2 come LS02 and LS03.
            Assert.Equal({"LS02", "LS03"}, p.ArtigosGet("LS01", 2).Select(Function(x) x.Codigo).ToArray)
            ' The log message must match exactly, including the two spaces after INI, with the
            ' start code and page size written into it.
            Assert.Equal(1, StandIn.Sql("SELECT COUNT(*) FROM velvovo_SysLog WHERE Mensagem = @p0", "ArtigosGet INI  DesdeExclusive=LS01 MaxElementos=2").Rows(0)(0))
            ' The third argument matches anywhere in the code, so "S03" finds LS03. An empty start
            ' code begins from the first article, and a maximum of 0 does not cut the list.
            Assert.Equal({"LS03"}, p.ArtigosContemNoCodigoGet("", 0, "S03").Select(Function(x) x.Codigo).ToArray)
            ' LS01, LS02 and LS03 all contain "LS0", but the exclusive start LS02 leaves only
            ' LS03.
            Assert.Equal({"LS03"}, p.ArtigosContemNoCodigoGet("LS02", 0, "LS0").Select(Function(x) x.Codigo).ToArray)
            ' LS03 was inserted last, so at this point it holds the newest change among the
            ' articles.
            Dim ultimo As SbsArtigo = a.ArtigosUltimoAlteradoGet()
            Assert.Equal("LS03", ultimo.Codigo)
            StandIn.Sql("UPDATE ARTIGOS SET NOME = 'Um alterado' WHERE CODIGO = 'LS01'")
            ' Passing LS03's DataUltAlteracao returns only rows changed after it. The update
            ' therefore makes LS01 the single result, carrying its new name.
            Dim alterados As List(Of SbsArtigo) = p.ArtigosAlteradosGet(10, ultimo.DataUltAlteracao)
            Assert.Equal({"LS01"}, alterados.Select(Function(x) x.Codigo).ToArray)
            Assert.Equal("Um alterado", alterados(0).Nome)

            ' DescritoresGet lists the articles flagged ARTOUDES. LS01 appears after LS00, while
            ' LS02, which lacks the flag, does not.
            Assert.Contains("LS01", a.DescritoresGet("LS00", 5).Select(Function(x) x.Codigo))
            Assert.DoesNotContain("LS02", a.DescritoresGet("LS00", 5).Select(Function(x) x.Codigo))
            ' LS01 is the most recently changed descriptor. Nothing changed after its version, so
            ' DescritoresAlteradosGet returns an empty list.
            Assert.Equal("LS01", a.DescritoresUltimoAlteradoGet().Codigo)
            Assert.Empty(a.DescritoresAlteradosGet(10, alterados(0).DataUltAlteracao))
        End Using
    End Sub

    <Fact>
    Public Sub ThePriceForACustomerFollowsItsPriceLineAndDiscountPlan()
        ' PR01 is in family '7' with IVA code 3. PR00 has IVA code 0, which the ArtigosInfo
        ' asserts use below.
        NovoArtigo("PR01", "Caneta", ", FAMILIA, IVA", ", '7', 3")
        NovoArtigo("PR00", "Isento", ", IVA", ", 0")
        ClientesTests.NovoCliente("PRC1", "Cliente precos", "506000001")
        ClientesTests.NovoCliente("PRC2", "Cliente sem grupo", "506000002")
        StandIn.Sql("UPDATE CLIENTES SET TPPRECO = 2, GRUPO_EMPRESA = '5', DESCCOMP = '10' WHERE CODIGO = 'PRC1'")
        StandIn.Sql("UPDATE CLIENTES SET TPPRECO = 2, GRUPO_EMPRESA = '' WHERE CODIGO = 'PRC2'")
        StandIn.Sql("INSERT INTO ItemSellingPrices VALUES ('PR01', 0, 1, 10), ('PR01', 0, 2, 8), ('PR01', 0, 3, 6)")
        ' Plan 1 carries the 10 discount. The eligible-item row (1, 5, 7) ties that plan to group
        ' 5 and family 7, which are PRC1's group and PR01's family.
        StandIn.Sql("INSERT INTO DiscountDefinition VALUES (1, 10, 0, 0, 0)")
        StandIn.Sql("INSERT INTO DiscountEligibleItem VALUES (1, 5, 7)")
        Using p As ParkingApi = Api(), u As New SbsUtilities
            Assert.Equal(7.2, p.ArtigoPvpParaClienteGet("PR01", "PRC1"), 6)
            Assert.Equal(10.0, p.ArtigoPvpParaClienteGet("PR01", "NAOHA"), 6)
            Assert.Equal(8.0, p.ArtigoPvpParaClienteGet("PR01", "PRC2"), 6)
            ' A lookup that fails is a fault, not a price.
            Dim servidor As String = SbsHlpDb.mDbServer
            ' The server setting is a shared field. Pointing it at an unusable server makes the
            ' lookup fail, and the failure surfaces as a FaultException whose message carries the
            ' method name.
            SbsHlpDb.mDbServer = "127.0.0.1,1"
            Try
                Assert.Contains("ArtigoPvpParaClienteGet Erro::", Assert.Throws(Of ServiceModel.FaultException)(Function() p.ArtigoPvpParaClienteGet("PR01", "PRC1")).Message)
            Finally
                ' Restoring in Finally matters because the field is shared and the tests run one
                ' after another. A failing assert must not leave the later tests on the bad
                ' server.
                SbsHlpDb.mDbServer = servidor
            End Try

            ' 100 less the customer's 10 gives 90. Then 10 and 5 cascade: 90 × 0.9 × 0.95 = 76.95
            ' per unit. Two units at the 1.23 factor give 153.9 × 1.23 = 189.297, which is
            ' returned as 189.3.
            Dim sim As SbsUtlSimulaPrecosOutput = u.SimulaPreco(New SbsUtlSimulaPrecosInput With {.CodCliente = "PRC1", .Desconto = "10+5", .Quantidade = 2, .PvpSemIVA = 100, .TxIVA = 1.23})
            Assert.Equal(76.95, sim.PrcUnitSemIVA)
            Assert.Equal(189.3, sim.ValTotalComIVA)
            ' With a comma the discount is one decimal figure, 10.5, not two discounts: 90 × 0.895
            ' = 80.55.
            Assert.Equal(80.55, u.SimulaPreco(New SbsUtlSimulaPrecosInput With {.CodCliente = "PRC1", .Desconto = "10,5", .Quantidade = 1, .PvpSemIVA = 100, .TxIVA = 1}).PrcUnitSemIVA)
            ' No discount given counts as an empty one: the customer's own discount alone.
            Dim semDesconto As SbsUtlSimulaPrecosOutput = u.SimulaPreco(New SbsUtlSimulaPrecosInput With {.CodCliente = "PRC1", .Desconto = Nothing, .Quantidade = 1, .PvpSemIVA = 100, .TxIVA = 1})
            Assert.Equal(EnumResultType.success, semDesconto.Type)
            Assert.Equal(u.SimulaPreco(New SbsUtlSimulaPrecosInput With {.CodCliente = "PRC1", .Desconto = "", .Quantidade = 1, .PvpSemIVA = 100, .TxIVA = 1}).PrcUnitSemIVA, semDesconto.PrcUnitSemIVA)

            ' With an empty RegimeIVA, IVA code 3 comes back as the factor 1.23, and PVPComIVA
            ' gives the stored PVPCIVA of 12.3.
            Dim info As SbsUtlArtigoInfoOutput = u.ArtigosInfo(New SbsUtlArtigoInfoInput With {.CodigoArtigo = "PR01", .RegimeIVA = ""})
            Assert.Equal(1.23, info.Artigo.TaxaIVA, 6)
            Assert.Equal(12.3, info.Artigo.PVPComIVA)
            ' For PR00, with IVA code 0, the price with IVA is 10, the price without IVA, not the
            ' stored PVPCIVA of 12.3.
            Assert.Equal(10.0, u.ArtigosInfo(New SbsUtlArtigoInfoInput With {.CodigoArtigo = "PR00", .RegimeIVA = ""}).Artigo.PVPComIVA)
            Assert.Equal(EnumResultType.error, u.ArtigosInfo(New SbsUtlArtigoInfoInput With {.CodigoArtigo = "NAOHA", .RegimeIVA = ""}).Type)
        End Using
    End Sub

    <Fact>
    Public Sub FamiliesAreReadListedAndFollowed()
        Using p As ParkingApi = Api()
            StandIn.Sql("INSERT INTO FAMILIA (COD, DESCR, GRUPO) VALUES ('FM1', 'Ferragens', 'G1'), ('FM2', 'Tintas', 'G1')")
            Dim fam As SbsFamilia = p.FamiliaGet("FM1")
            Assert.Equal("Ferragens", fam.Nome)
            ' FamiliasGet starts after the given code, as ArtigosGet does, so after FM1 with a
            ' page of 1 comes FM2 alone.
            Assert.Equal({"FM2"}, p.FamiliasGet("FM1", 1).Select(Function(x) x.Codigo).ToArray)
            StandIn.Sql("UPDATE FAMILIA SET DESCR = 'Ferragens e afins' WHERE COD = 'FM1'")
            Dim alteradas As List(Of SbsFamilia) = p.FamiliasAlteradasGet(10, p.FamiliaGet("FM2").DataUltAlteracao)
            ' Both families come back, FM2 as well as the updated FM1. They are sorted before
            ' comparing because the call's order is not what is checked here.
            Assert.Equal({"FM1", "FM2"}, alteradas.Select(Function(x) x.Codigo).OrderBy(Function(c) c).ToArray)
            Assert.Equal(EnumResultType.error, p.FamiliaGet("NAOHA").Type)
        End Using
    End Sub

    <Fact>
    Public Sub TheStructureOfArticlesIsRead()
        ' ST-REF has an empty CODREF and the size types TAM and COR. ST-REF-M points at it through
        ' CODREF, with measures M and AZ. ST-SIMP has neither a reference nor size types.
        NovoArtigo("ST-REF", "Camisa", ", CODREF, TMHOR, TMVER", ", '', 'TAM', 'COR'")
        NovoArtigo("ST-REF-M", "Camisa M azul", ", CODREF, TMHOR, TMVER, MEDHOR, MEDVERT", ", 'ST-REF', 'TAM', 'COR', 'M', 'AZ'")
        NovoArtigo("ST-SIMP", "Simples", ", CODREF, TMHOR, TMVER", ", '', '', ''")
        ' This single OPERAFAC row makes ST-SIMP a component of ST-REF, and it is the one entry
        ' ComponentesGet returns.
        StandIn.Sql("INSERT INTO OPERAFAC (ARTIGO, SEQ, FACTOR, OPERACAO, QUANTIDA) VALUES ('ST-REF', 1, 'ST-SIMP', 'CORTE', 2)")
        StandIn.Sql("INSERT INTO MEDTAMCO VALUES ('TAM', 'M', 'Médio'), ('TAM', 'L', 'Grande')")
        Using a As New SbsArtigos
            StandIn.Connection()
            Dim comp As List(Of SbsArtigoComponente) = a.ComponentesGet("ST-REF")
            Assert.Single(comp)
            ' "ST-" is a code prefix and 10 a cap. ST-REF has the dependent ST-REF-M, so it is
            ' listed; ST-SIMP has no dependent, so it is not.
            Assert.Contains("ST-REF", a.ArtigosComDependentesGet("ST-", 10).Select(Function(x) x.Codigo))
            Assert.DoesNotContain("ST-SIMP", a.ArtigosComDependentesGet("ST-", 10).Select(Function(x) x.Codigo))
            ' ST-SIMP has no reference and no dependents, so it is the kind this call lists.
            Assert.Contains("ST-SIMP", a.ArtigosSemDependentesNemDependentesGet("ST-", 10).Select(Function(x) x.Codigo))
            Assert.Equal({"ST-REF-M"}, a.ArtigosDependentesGet("ST-REF").Select(Function(x) x.Codigo).ToArray)
            ' ArtigosDaReferenciaGet gives the variants of ST-REF; the only one, ST-REF-M, has
            ' horizontal measure M.
            Assert.Equal({"M"}, a.ArtigosDaReferenciaGet("ST-REF").Select(Function(x) x.CodMedidaHor).ToArray)
            ' The prefix "TA" matches type TAM. The measures come back as L, M even though they
            ' were inserted M, L.
            Assert.Equal({"L", "M"}, a.ArtigosTiposMedidasGet("TA", 10).Select(Function(x) x.CodMedida).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub AdditionalTaxesAreReadWithTheirExceptionsAndTables()
        ' TX-ECO is the tax article: tax type TT1, ARTOUDES -1, IVA code 3, group GX, category C1,
        ' level N1 and PRSTND 0.5.
        NovoArtigo("TX-ECO", "Ecovalor", ", TAXA, ARTOUDES, INACTIVO, IVA, GRUPO, CATEGOR, NIVEL, PRSTND", ", 'TT1', -1, 0, 3, 'GX', 'C1', 'N1', 0.5")
        ' TX-ART sits in group GX and TX-OUT in group GY. Only GX has an exception row, so only
        ' TX-ART picks up a tax.
        NovoArtigo("TX-ART", "Frigorifico", ", GRUPO, FAMILIA, SUBFAMIL", ", 'GX', 'FX', 'SX'")
        NovoArtigo("TX-OUT", "Sem taxa", ", GRUPO", ", 'GY'")
        StandIn.Sql("INSERT INTO ECOTIPO VALUES ('TT1', 'REEE grandes', 1)")
        StandIn.Sql("INSERT INTO ECOCATEG VALUES ('C1', 'TT1', 'Categoria 1')")
        StandIn.Sql("INSERT INTO ECONIVEL VALUES ('N1', 'Nivel 1')")
        ' The exception ties group GX, with '*' for family, subfamily and article, to TX-ECO with
        ' quantity 1. TX-ART therefore matches through its group even though its family is FX.
        StandIn.Sql("INSERT INTO ECOEXCEP (GRUPO, FAMILIA, SUBFAM, ARTIGO, ECOVALOR, QTDEXCEP) VALUES ('GX', '*', '*', '*', 'TX-ECO', 1)")
        Using a As New SbsArtigos
            Assert.Equal({"TX-ECO"}, a.TaxasAdicionaisArtigoGet("TX-ART").Select(Function(x) x.Codigo).ToArray)
            ' TaxaDeIVA is given as a percentage, 23 for IVA code 3, whereas ArtigosInfo gives the
            ' same code as the factor 1.23.
            Assert.Equal(23.0, a.TaxasAdicionaisArtigoGet("TX-ART")(0).TaxaDeIVA)
            Assert.Equal("REEE grandes", a.TaxasAdicionaisExArtigoGet("TX-ART")(0).TipoTaxaNome)
            Assert.Empty(a.TaxasAdicionaisArtigoGet("TX-OUT"))
            ' An unknown article yields a list whose first entry carries the error, not an empty
            ' list.
            Assert.Equal(EnumResultType.error, a.TaxasAdicionaisArtigoGet("NAOHA")(0).Type)
            Assert.Contains("TX-ECO", a.TaxasAdicionaisGet().Select(Function(x) x.Codigo))
            Assert.Contains("TX-ECO", a.TaxasAdicionaisExGet().Select(Function(x) x.Codigo))
            ' Only the Type of each entry is checked here, so an empty list also passes.
            Assert.DoesNotContain(a.TaxasAdicionaisAlteradasGet(Date.Today), Function(x) x.Type <> EnumResultType.success)
            Assert.DoesNotContain(a.TaxasAdicionaisExAlteradasGet(Date.Today), Function(x) x.Type <> EnumResultType.success)
            Assert.Equal("Ecovalor", a.TaxaAdicionalGet("TX-ECO").Nome)
            Assert.Equal("Nivel 1", a.TaxaAdicionalExGet("TX-ECO").NivelNome)
            Assert.Contains("TX-ECO", a.TaxasAdicionaisExcepcoesGet().Select(Function(x) x.Taxa))
            Assert.Contains("Nivel 1", a.TaxasAdicionaisNiveisGet().Select(Function(x) x.Descricao))
            Assert.Contains("REEE grandes", a.TaxasAdicionaisTiposGet().Select(Function(x) x.Descricao))
            Assert.Contains("Categoria 1", a.TaxasAdicionaisCategoriasGet().Select(Function(x) x.Descricao))
            ' C1 is the one category inserted for tax type TT1.
            Assert.Equal({"C1"}, a.TaxasAdicionaisCategoriasDaTaxaGet("TT1").Select(Function(x) x.Categoria).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub StockAndTheLinesOfSalesOrdersAndPurchasesAreListed()
        NovoArtigo("HS01", "Martelo")
        ClientesTests.NovoCliente("HSC1", "Historico Lda", "507000001")
        StandIn.Sql("INSERT INTO FORNEC (CODIGO, NOME) VALUES ('HSF1', 'Fornecedor Lda')")
        StandIn.Sql("INSERT INTO ARTARM VALUES ('HS01', 'A1', 10, 2, 1, 5), ('HS01', 'A2', 4, 0, 0, 0)")
        ' The header takes type, number, date, third party, TPTERC, AREAG, NATCONTA, SINALCT,
        ' TPOPER and NIF from d(0) to d(9). The line takes type, number, quantity d(10), value
        ' d(11) and the header date. Every document is series '1' of 2026.
        Dim cab As String = "INSERT INTO DOCGCCAB (TPDOC, SERIE, NNUMDOC, ANO, DATA, TERCEIRO, TPTERC, AREAG, NATCONTA, SINALCT, TPOPER, NVIAS, NCONTRIB) VALUES (@p0, '1', @p1, 2026, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 0, @p9)"
        Dim lin As String = "INSERT INTO DOCGCLIN (TPDOCUM, SERIE, NNUMDOC, ANO, NUMLINHA, ARTIGO, DESCR, QUANT, PRUNIT, VALOR, DATA) VALUES (@p0, '1', @p1, 2026, 1, 'HS01', 'Martelo', @p2, 5, @p3, @p4)"
        Dim nome As String = "INSERT INTO TERCVDI VALUES (@p0, '1', 2026, @p1, @p2)"
        ' These are two HFT sales to HSC1 dated 1 and 9 February, an HEN customer order, an HEF
        ' supplier order and an HVF purchase from HSF1. Each kind carries its own TPTERC, AREAG,
        ' NATCONTA, SINALCT and TPOPER values.
        For Each d In {New Object() {"HFT", 1, New Date(2026, 2, 1), "HSC1", 2, 4, 1, 1, 2, "507000001", 4.0, 18.0},
                       New Object() {"HFT", 2, New Date(2026, 2, 9), "HSC1", 2, 4, 1, 1, 2, "507000001", 2.0, 10.0},
                       New Object() {"HEN", 1, New Date(2026, 2, 2), "HSC1", 2, 2, 0, 0, 0, "507000001", 3.0, 15.0},
                       New Object() {"HEF", 1, New Date(2026, 2, 3), "HSF1", 1, 2, 0, 0, 0, "", 6.0, 30.0},
                       New Object() {"HVF", 1, New Date(2026, 2, 4), "HSF1", 1, 4, 1, 2, 1, "", 8.0, 40.0}}
            StandIn.Sql(cab, d(0), d(1), d(2), d(3), d(4), d(5), d(6), d(7), d(8), d(9))
            StandIn.Sql(lin, d(0), d(1), d(10), d(11), d(2))
            ' Each document also gets a TERCVDI name built from its third-party code, such as
            ' "Nome HSC1".
            StandIn.Sql(nome, d(0), d(1), "Nome " & d(3))
        Next
        Using u As New SbsUtilities
            StandIn.Connection()
            Dim stock As SbsUtlExistenciasNosArmazensOutput = u.ExistenciasNosArmazens(New SbsUtlExistenciasNosArmazensInput With {.CodigoArtigo = "HS01"})
            ' A1 holds the quantities 10, 2, 1 and 5, and A2 holds 4 with zeros. The warehouses
            ' come back in code order, and the next asserts pin A1 at 9 available and 13 on term.
            Assert.Equal({"A1", "A2"}, stock.Linhas.Select(Function(x) x.Armazem).ToArray)
            Assert.Equal(9.0, stock.Linhas(0).Disponivel)
            Assert.Equal(13.0, stock.Linhas(0).ExistenciaAPrazo)

            Dim vendas As SbsUtlLinhasVendaClienteOutput = u.LinhasVendaCliente(New SbsUtlLinhasVendaClienteInput With {.TopVendas = 1, .CodigoCliente = "HSC1", .CodigoArtigo = "", .DescricaoArtigo = "", .NifCliente = ""})
            ' TopVendas 1 keeps one line, from document 2, the later sale. That line is 2 units
            ' worth 10, so the net unit price is 5.
            Assert.Equal({2}, vendas.Linhas.Select(Function(x) x.NumDocumento).ToArray)
            Assert.Equal(5.0, vendas.Linhas(0).PrUnitLiquido)
            ' TopVendas 0 does not limit the list. The description and NIF filters take %
            ' patterns: "martel%" matches "Martelo" despite the case, and "507%" matches HSC1's
            ' NIF. Together they select the two HFT sale lines.
            Assert.Equal(2, u.LinhasVendaCliente(New SbsUtlLinhasVendaClienteInput With {.TopVendas = 0, .CodigoCliente = "", .CodigoArtigo = "", .DescricaoArtigo = "martel%", .NifCliente = "507%"}).Linhas.Count)

            ' Each of the three lists holds only the document of its kind: customer orders give
            ' HEN, supplier orders HEF and purchases HVF.
            Assert.Equal({"HEN"}, u.LinhasEncomendasClienteArtigo(New SbsUtlLinhasEncomendasClienteInput With {.TopEncomendas = 5, .CodigoArtigo = "HS01"}).Linhas.Select(Function(x) x.TipoDocumento).ToArray)
            Assert.Equal({"HEF"}, u.LinhasEncomendasFornecedorArtigo(New SbsUtlLinhasEncomendasFornecedorInput With {.TopEncomendas = 5, .CodigoArtigo = "HS01"}).Linhas.Select(Function(x) x.TipoDocumento).ToArray)
            Assert.Equal({"HVF"}, u.LinhasCompraArtigo(New SbsUtlLinhasComprasArtigoInput With {.TopCompras = 5, .CodigoArtigo = "HS01"}).Linhas.Select(Function(x) x.TipoDocumento).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub OrdersToManufactureAreGroupedByOrder()
        ClientesTests.NovoCliente("MFC1", "Fabrico Lda", "508000001")
        ' The order header is dated 10 April, with customer reference REF-9 in VNUMDOC.
        StandIn.Sql("INSERT INTO DOCGCCAB (TPDOC, SERIE, NNUMDOC, ANO, DATA, TERCEIRO, VNUMDOC, NVIAS, DATENEW) VALUES ('ENC', '1', 901, 2026, @p0, 'MFC1', 'REF-9', 0, @p0)", New Date(2026, 4, 10))
        StandIn.Sql("INSERT INTO DOCGCLIN (TPDOCUM, SERIE, NNUMDOC, ANO, NUMLINHA, ARTIGO, QUANT, PRUNIT, DATA, LINANU) VALUES ('ENC', '1', 901, 2026, 1, 'MF-A', 3, 7.5, @p0, 0), ('ENC', '1', 901, 2026, 2, 'MF-B', 1, 2, @p0, 0)", New Date(2026, 4, 20))
        ' Each order line gets a U_VELVOVO_DOCGCLIN row keyed by type, series, number, year and
        ' line, with quantities 3 and 1 matching QUANT.
        StandIn.Sql("INSERT INTO U_VELVOVO_DOCGCLIN VALUES ('ENC', '1', 901, 2026, 1, 3, 0, -1, 1), ('ENC', '1', 901, 2026, 2, 1, 0, -1, 1)")
        Using a As New SbsArtigos
            Dim docs As List(Of SbsDocumentoParaFabrico) = a.ArtigosParaFabricoGet("2026-4-10", "2026-4-10")
            ' Single on MFC1 keeps the check to this order among any others in the date range.
            Dim doc As SbsDocumentoParaFabrico = docs.Single(Function(d) d.DocHeader.Cliente = "MFC1")
            ' NumeroEncomenda joins type, series, number and year with hyphens, and DataEncomenda
            ' is written as day-month-year.
            Assert.Equal("ENC-1-901-2026", doc.DocHeader.NumeroEncomenda)
            Assert.Equal("REF-9", doc.DocHeader.RefCliente)
            Assert.Equal("10-04-2026", doc.DocHeader.DataEncomenda)
            ' Variante carries each line's article code, in line order.
            Assert.Equal({"MF-A", "MF-B"}, doc.DocLines.Select(Function(l) l.Variante).ToArray)
            Assert.Equal(3.0, doc.DocLines(0).Quantidade)
            Assert.Empty(a.ArtigosParaFabricoGet("2026-04-11", "2026-04-30"))
        End Using
    End Sub

End Class
