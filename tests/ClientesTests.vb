Imports cydeLia
Imports elvaRen
Imports lorreTia
Imports Xunit

''' <summary>
''' Tests of customer lookups, row-version tracking, templates, inserts, updates, web credentials
''' and statements. NovoCliente is also used by ArtigosTests and DocumentosTests to seed customers.
''' </summary>
Public Class ClientesTests

    Private Shared Function Api() As ParkingApi
        StandIn.Connection()
        Return New ParkingApi
    End Function

    ''' <summary>
    ''' Every seeded customer gets NUMERO 900, locality Braga and ZONAGEO '1', so NUMERO is not
    ''' unique among them and the tests search by code, NIF, phone or email.
    ''' </summary>
    Friend Shared Sub NovoCliente(codigo As String, nome As String, nif As String, Optional telef As String = "", Optional email As String = "")
        StandIn.Sql("INSERT INTO CLIENTES (CODIGO, NUMERO, NOME, NCONTRIB, TELEF, EMAIL, LOCAL, ZONAGEO) VALUES (@p0, 900, @p1, @p2, @p3, @p4, 'Braga', '1')", codigo, nome, nif, telef, email)
    End Sub

    <Fact>
    Public Sub ACustomerIsFoundByCodeTaxNumberPhoneAndEmail()
        NovoCliente("LK01", "Lookup Lda", "501000001", "253000001", "lookup@exemplo.pt")
        StandIn.Sql("INSERT INTO CLCLIE (CODIGO, CL01) VALUES ('LK01', 'guardada')")
        Using p As ParkingApi = Api(), c As New SbsClientes, u As New SbsUtilities
            ' The code is given in lower case and still finds LK01.
            Assert.Equal("Lookup Lda", p.ClienteGet("lk01").Nome)
            Assert.Equal("", p.ClienteGet("lk01").PassWord)
            Assert.Equal("LK01", p.ClientePorNifGet("501000001").Codigo)
            Assert.Equal("LK01", c.ClientePorTelefoneGet("253000001").Codigo)
            Assert.Equal("LK01", c.ClientePorEmailGet("lookup@exemplo.pt").Codigo)
            ' The Braga written to LOCAL by NovoCliente comes back as Localidade.
            Assert.Equal("Braga", u.Cliente(New SbsUtlClienteInput With {.CodCliente = "LK01"}).Cliente.Localidade)

            Dim falta As SbsCliente = p.ClienteGet("NAOHA")
            Assert.Equal(EnumResultType.error, falta.Type)
            ' A missing customer yields an error result whose message says it does not exist, not
            ' Nothing.
            Assert.Contains("não existe", falta.Message)
            Assert.Equal(EnumResultType.error, p.ClientePorNifGet("999999990").Type)
            Assert.Equal(EnumResultType.error, u.Cliente(New SbsUtlClienteInput With {.CodCliente = "NAOHA"}).Type)
        End Using
    End Sub

    <Fact>
    Public Sub ChangedCustomersAreFollowedByRowversion()
        Using c As New SbsClientes
            StandIn.Connection()
            NovoCliente("RV01", "Primeiro", "502000001")
            ' RV01 is the latest change at this point, and its DataUltAlteracao becomes the bound
            ' for the later queries.
            Dim ultimo As SbsCliente = c.ClientesUltimoAlteradoGet()
            Assert.Equal("RV01", ultimo.Codigo)
            NovoCliente("RV02", "Segundo", "502000002")
            StandIn.Sql("UPDATE CLIENTES SET NOME = 'Primeiro alterado' WHERE CODIGO = 'RV01'")
            Dim alterados As List(Of SbsCliente) = c.ClientesAlteradosGet(10, ultimo.DataUltAlteracao)
            ' After the bound come RV02, which was inserted, and then RV01, which was updated, in
            ' the order of their changes.
            Assert.Equal({"RV02", "RV01"}, alterados.Select(Function(x) x.Codigo).ToArray)
            Assert.Equal("Primeiro alterado", alterados(1).Nome)
            ' Take(0).Concat builds a new array holding the same bytes as ultimo's version. With a
            ' maximum of 1, only the first change after it, RV02, comes back.
            Assert.Equal({"RV02"}, c.ClientesAlteradosGet(1, alterados(0).DataUltAlteracao.Take(0).Concat(ultimo.DataUltAlteracao).ToArray).Select(Function(x) x.Codigo).ToArray)

            ' ClientesGet starts after the given code, so with a page of 1 it returns RV02.
            Dim pagina As List(Of SbsCliente) = c.ClientesGet("RV01", 1)
            Assert.Equal({"RV02"}, pagina.Select(Function(x) x.Codigo).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub ANewCustomerTemplateCopiesTheDefaultWithTheNextNumber()
        Using p As ParkingApi = Api()
            ' The expected number is read before the call. If the highest NUMERO is 900, the
            ' template gets number 901 and code "901".
            Dim maior As Integer = CInt(StandIn.Sql("SELECT MAX(NUMERO) FROM CLIENTES").Rows(0)(0))
            Dim novo As SbsCliente = p.ClienteCreate()
            Assert.Equal(EnumResultType.success, novo.Type)
            Assert.Equal(maior + 1, novo.Numero)
            Assert.Equal((maior + 1).ToString, novo.Codigo)
            Assert.Equal("PT", novo.Pais)
            Assert.Equal("", novo.Nome)
        End Using

        ' Web customers number on from the last W code.
        NovoCliente("W1000", "Web mil", "509100000")
        ' A SbsClientes built with this identifier string numbers new codes from the W series. The
        ' check holds while W1000 is the highest W code in the table.
        Using web As New SbsClientes("{79316A4D-FC37-47B8-89D6-4B31F24AF9AE}")
            Assert.Equal("W1001", web.ClienteCreate().Codigo)
        End Using
    End Sub

    <Fact>
    Public Sub ACustomerIsCreatedInTheErpAndFoundAfterwards()
        Using p As ParkingApi = Api()
            ' The arguments are, by position, name, address, locality, postal code, phone, NIF and
            ' email. The new code comes back in novo.Codigo, and the customer is then found by
            ' code and by NIF.
            Dim novo As SbsCliente = p.ClienteInsertEx("Maria Lopes", "Rua A 1", "Lisboa", "1000-001", "210000001", "500000019", "maria@exemplo.pt")
            Assert.Equal(EnumResultType.success, novo.Type)
            Assert.Equal("Maria Lopes", p.ClienteGet(novo.Codigo).Nome)
            Assert.Equal(novo.Codigo, p.ClientePorNifGet("500000019").Codigo)

            ' The template from ClienteCreate is filled with a name and a NIF, then passed to
            ' ClienteInsert. After that it is found by NIF.
            Dim outro As SbsCliente = p.ClienteCreate()
            outro.Nome = "Rui Alves"
            outro.NumeroContribuinte = "500000027"
            Assert.Equal(EnumResultType.success, p.ClienteInsert(outro).Type)
            Assert.Equal("Rui Alves", p.ClientePorNifGet("500000027").Nome)

            ' An empty NIF is refused with an error result whose message names the field as
            ' required.
            Dim semNif As SbsCliente = p.ClienteInsertEx("Sem Nif", "", "", "", "", "", "")
            Assert.Equal(EnumResultType.error, semNif.Type)
            Assert.Contains("Nº de Contribuinte é obrigatório", semNif.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ACustomerIsUpdatedInTheErp()
        NovoCliente("UP01", "Antes", "503000001")
        Using p As ParkingApi = Api()
            Dim cli As SbsCliente = p.ClienteGet("UP01")
            cli.Nome = "Depois"
            ' ClienteUpdate takes the object read by ClienteGet and changed in place.
            ' ClienteUpdateEx takes the code first, then the same fields as ClienteInsertEx.
            Assert.Equal(EnumResultType.success, p.ClienteUpdate(cli).Type)
            Assert.Equal("Depois", p.ClienteGet("UP01").Nome)
            Assert.Equal(EnumResultType.success, p.ClienteUpdateEx("UP01", "Outra vez", "Rua B", "Faro", "8000-001", "289000001", "503000001", "up@exemplo.pt").Type)
            Dim lido As SbsCliente = p.ClienteGet("UP01")
            Assert.Equal("Outra vez", lido.Nome)
            Assert.Equal("Faro", lido.Localidade)

            ' An empty code and an empty NIF each yield an error result.
            Assert.Equal(EnumResultType.error, p.ClienteUpdateEx("", "x", "", "", "", "", "503000001", "").Type)
            Assert.Equal(EnumResultType.error, p.ClienteUpdateEx("UP01", "x", "", "", "", "", "", "").Type)
        End Using
    End Sub

    <Fact>
    Public Sub WebCredentialsAreStoredAndLookedUpOverHttp()
        NovoCliente("AU01", "Web Lda", "504000001")
        ' The calls go through HostTests.OverHttp, whose callback receives the client p.
        HostTests.OverHttp(
            Sub(p)
                ' Before credentials are set, the user id check returns error; after
                ' ClienteAutenticacaoUpdate it returns success.
                Assert.Equal(EnumResultType.error, p.ClienteUserIdExiste("webuser").Type)
                Assert.Equal(EnumResultType.success, p.ClienteAutenticacaoUpdate("AU01", "webuser", "s3gredo").Type)
                Assert.Equal(EnumResultType.success, p.ClienteUserIdExiste("webuser").Type)
                ' The right password returns AU01, and a wrong one gives an error result.
                Assert.Equal("AU01", p.ClientePorAutenticacaoGet("webuser", "s3gredo").Codigo)
                Assert.Equal(EnumResultType.error, p.ClientePorAutenticacaoGet("webuser", "errada").Type)
                Dim falta As SbsResult = p.ClienteAutenticacaoUpdate("NAOHA", "x", "y")
                Assert.Equal(EnumResultType.error, falta.Type)
                Assert.Contains("não existe", falta.Message)
                ' An empty password is refused, with a message saying it is required.
                Assert.Contains("Password é obrigatória", p.ClienteAutenticacaoUpdate("AU01", "webuser", "").Message)
            End Sub)
    End Sub

    <Fact>
    Public Sub TheStatementsListPendingDocumentsAndTheAccountHistory()
        NovoCliente("EX01", "Extrato Lda", "505000001")
        ' The parameters are type, number, portfolio TPCNT, one date used for both issue and due
        ' date, one value for both value columns, one pending amount for both pending columns, and
        ' DEBCRED: 1 for FT, 2 for NC.
        Dim pend As String = "INSERT INTO PENDENTE (TPTERC, TERCEIRO, TPDOC, SERIE, NNUMDOC, TPCNT, DATADOC, DATAVENC, VLDOC, VLDOCESC, VLPENDE, VLPENESC, DEBCRED, VENDEDOR) VALUES (2, 'EX01', @p0, 1, @p1, @p2, @p3, @p3, @p4, @p4, @p5, @p5, @p6, '1')"
        StandIn.Sql(pend, "FT", 1, 1, New Date(2026, 1, 10), 100.0, 100.0, 1)
        ' The NC of 20 January credits 30 with nothing left pending.
        StandIn.Sql(pend, "NC", 2, 1, New Date(2026, 1, 20), 30.0, 0.0, 2)
        StandIn.Sql(pend, "FT", 3, 1, New Date(2026, 3, 5), 50.0, 50.0, 1)
        StandIn.Sql(pend, "FT", 4, 2, New Date(2026, 3, 6), 20.0, 20.0, 1)
        Using c As New SbsClientes, u As New SbsUtilities
            ' Dates are day-month-year strings, and only FT 3 and FT 4 fall pending within March.
            Dim pendentes As List(Of SbsClienteExtratoPendentes) = c.ClienteExtratoPendentesGet("EX01", "01-03-2026", "31-03-2026")
            Assert.Equal({3, 4}, pendentes.Select(Function(x) x.Numero).OrderBy(Function(n) n).ToArray)
            ' NumSerieFormatado is series/number, so FT 3 of series 1 reads "1/3".
            Assert.Equal("1/3", pendentes.First(Function(x) x.Numero = 3).NumSerieFormatado)

            Dim conta As List(Of SbsClienteExtratoConta) = c.ClienteExtratoHistoricoGet("EX01", "01-03-2026", "31-03-2026")
            ' The opening balance nets the earlier movements: FT 1 of 100 less NC 2 of 30 gives
            ' 70. FT 3 adds 50 for 120 in portfolio 1. FT 4, in portfolio 2, starts its own
            ' running balance at 20.
            Assert.Equal({"Saldo Anterior", "FT 1/3", "FT 1/4"}, conta.Select(Function(x) x.TipoNumSerieFormatado).ToArray)
            Assert.Equal({70.0, 120.0, 20.0}, conta.Select(Function(x) x.Saldo).ToArray)
            Assert.Equal({1, 1, 2}, conta.Select(Function(x) x.CarteiraCodigo).ToArray)
            ' The velvovo_EXTHIS table is left empty once the statement is built.
            Assert.Equal(0, StandIn.Sql("SELECT COUNT(*) FROM velvovo_EXTHIS").Rows(0)(0))

            Dim porCarteira As SbsUtlPendentesClienteOutput = u.PendentesCliente(New SbsUtlPendentesClienteInput With {.CodigoCliente = "EX01"})
            ' Per portfolio, the pending totals are 100 + 0 + 50 = 150 for portfolio 1 and 20 for
            ' portfolio 2.
            Assert.Equal({150.0, 20.0}, porCarteira.Linhas.Select(Function(x) x.Total).ToArray)
        End Using
    End Sub

End Class
