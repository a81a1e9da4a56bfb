Imports cydeLia
Imports elvaRen
Imports lorreTia
Imports Xunit

Public Class TabelasTests

    Private Shared Function Api() As ParkingApi
        StandIn.Connection()
        Return New ParkingApi
    End Function

    <Fact>
    Public Sub ShippingModesAndPaymentMethodsAreRead()
        ' The rows go in through plain SQL so that only the reading side of the API is tested.
        StandIn.Sql("INSERT INTO EXPEDIR (CODIGO, DESCR) VALUES ('TB1', 'Estafeta')")
        StandIn.Sql("INSERT INTO MODOPGT (CODIGO, DESCR, DOCBAN, JUROS, TIPOSAFT) VALUES ('TB1', 'Transferência', 'TRF', -1, 3)")
        Using p As ParkingApi = Api()
            Assert.Contains("Estafeta", p.ModosExpedicaoGet().Select(Function(x) x.Descricao))
            Assert.Equal("Estafeta", p.ModoExpedicaoGet("TB1").Descricao)
            ' An unknown code comes back as a result of Type error instead of an exception.
            Assert.Equal(EnumResultType.error, p.ModoExpedicaoGet("NAOHA").Type)
            Assert.Contains("TB1", p.MeiosPagamentoGet().Select(Function(x) x.Codigo))
            Dim meio As SbsMeiosPagamento = p.MeioPagamentoGet("TB1")
            Assert.Equal("Transferência", meio.Descricao)
            ' The DOCBAN column is read into DocBancarioClientes.
            Assert.Equal("TRF", meio.DocBancarioClientes)
            Assert.Equal(EnumResultType.error, p.MeioPagamentoGet("NAOHA").Type)
        End Using
    End Sub

    <Fact>
    Public Sub ACustomersAddressesAreInsertedReadUpdatedAndDeleted()
        ' SbsTabelasTerceiros does the writes, and ParkingApi reads them back.
        Using p As ParkingApi = Api(), t As New SbsTabelasTerceiros
            Dim m As New SbsMoradas With {.Terceiro = "MRC1", .CodigoMorada = "002", .TipoMorada = "E", .Contato = "Rita", .Morada = "Rua D 4",
                                          .Localidade = "Aveiro", .CodPostal = "3800-001", .Telefone = "234000001", .Fax = "", .Telex = "",
                                          .Pais = "PT", .Descricao = "Armazém", .CodigoEAN = "", .Morada2 = ""}
            Assert.Equal(EnumResultType.success, t.MoradaClienteInsert(m).Type)
            ' A second insert with the same customer and address code is refused with a "já
            ' existe" message.
            Assert.Contains("já existe", t.MoradaClienteInsert(m).Message)
            Assert.Equal("Aveiro", p.MoradaClienteGet("MRC1", "002").Localidade)
            ' Single also checks that this customer has exactly one address.
            Assert.Equal("PT", p.MoradasClienteGet("MRC1").Single.Pais)
            m.Localidade = "Ílhavo"
            Assert.Equal(EnumResultType.success, t.MoradaClienteUpdate(m).Type)
            Assert.Equal("Ílhavo", p.MoradaClienteGet("MRC1", "002").Localidade)
            Assert.Equal(EnumResultType.success, t.MoradaClienteDelete("MRC1", "002").Type)
            Assert.Empty(p.MoradasClienteGet("MRC1"))
            ' After the delete, both update and delete report "não existe" for the same key.
            Assert.Contains("não existe", t.MoradaClienteUpdate(m).Message)
            Assert.Contains("não existe", t.MoradaClienteDelete("MRC1", "002").Message)
        End Using
    End Sub

    <Fact>
    Public Sub AddressTypesAreInsertedReadUpdatedAndDeleted()
        Using t As New SbsTabelasTerceiros
            StandIn.Connection()
            Assert.Equal(EnumResultType.success, t.TipoMoradaInsert(New SbsTipoMorada With {.Codigo = "TM1", .Descricao = "Entrega"}).Type)
            Assert.Equal("Entrega", t.TipoMoradaGet("TM1").Descricao)
            Assert.Contains("TM1", t.TiposMoradaGet().Select(Function(x) x.Codigo))
            ' The update replaces the description of code TM1, which the following read confirms.
            Assert.Equal(EnumResultType.success, t.TipoMoradaUpdate(New SbsTipoMorada With {.Codigo = "TM1", .Descricao = "Faturação"}).Type)
            Assert.Equal("Faturação", t.TipoMoradaGet("TM1").Descricao)
            Assert.Equal(EnumResultType.success, t.TipoMoradaDelete("TM1").Type)
            Assert.DoesNotContain("TM1", t.TiposMoradaGet().Select(Function(x) x.Codigo))
        End Using
    End Sub

    <Fact>
    Public Sub ValidationTokensFreeTablesAndVatRegimesAreKept()
        StandIn.Connection()
        Using New SbsClientes
            ' On the fresh database the validation table does not exist until UserValidationCreate
            ' makes it.
            Assert.False(SbsHlpDb.UserValidationExists())
            SbsHlpDb.UserValidationCreate()
            Assert.True(SbsHlpDb.UserValidationExists())
            SbsHlpDb.UserValidationInsert("token-1")
            ' A lookup in upper case finds the token that was inserted in lower case.
            Dim token As DataTable = SbsHlpDb.UserValidationGet("TOKEN-1")
            Assert.Equal(1, token.Rows.Count)
            ' The token row is stamped with today's date.
            Assert.Equal(Date.Today, CDate(token.Rows(0)("DataOperacao")).Date)
            Assert.Equal(0, SbsHlpDb.UserValidationGet("token-2").Rows.Count)

            StandIn.Sql("INSERT INTO TABLIV01 VALUES ('L1', 'Livre um'), ('L2', 'Livre dois')")
            ' With table number 1, the generic query reads the rows inserted into TABLIV01,
            ' filters them with the given WHERE text and orders them by CODIGO.
            Assert.Equal({"L2"}, SbsHlpDb.TabelasLivresGenericQuery(1, "DESCR LIKE '%dois'", "CODIGO").Rows.Cast(Of DataRow).Select(Function(r) r("CODIGO")).ToArray)
            ' The query expects regime "1" to have 23 in its TX3 column.
            Assert.Equal(23.0, SbsHlpDb.RegimesIvaGenericQuery("CODIGO='1'", "").Rows(0)("TX3"))
        End Using
    End Sub

    <Fact>
    Public Sub ALogEntryIsReadByIdAndAppendedToAFile()
        StandIn.Connection()
        Using New SbsClientes
            Dim log As New SbsLogger(SbsHlpDb.DbSysBuildConnectionString, "PorId", "tester")
            ' A warning entry is stored with Tipo 2, as read back below, and with the user name
            ' passed to the constructor.
            log.WriteEntry("procurada", SbsLogger.LogEntryType.EntryWarning, 5)
            Dim ultima As LogEntry = log.ReadEntryLast("PorId", 5)
            Dim lida As LogEntry = log.ReadEntryById(ultima.Id)
            Assert.Equal("procurada", lida.Message)
            Assert.Equal(2, lida.Tipo)
            Assert.Equal("tester", lida.Utilizador)
            ' An Id with no entry gives Nothing instead of an empty entry.
            Assert.Null(log.ReadEntryById(ultima.Id + 1000))

            Dim ficheiro As String = IO.Path.GetTempFileName
            ' Each call to Log appends one line to the file.
            log.Log(ficheiro, "uma linha")
            log.Log(ficheiro, "outra")
            Dim linhas() As String = IO.File.ReadAllLines(ficheiro)
            IO.File.Delete(ficheiro)
            Assert.Equal(2, linhas.Length)
            ' Each line starts with the date in dd-MM-yyyy form, and the text follows a colon.
            Assert.EndsWith(":outra", linhas(1))
            Assert.StartsWith(Date.Today.ToString("dd-MM-yyyy"), linhas(0))
        End Using
    End Sub

End Class
