Imports lorreTia


''' <summary>
''' Each public method takes an input object, runs one SbsHlpDb query and copies the columns into a
''' new output object. Failures are reported through the output's Type, Message and Erro and written
''' to the log, not thrown to the caller.
''' </summary>
Public Class SbsUtilities

#Region " Construtores / Destrutores "

    Implements IDisposable
    ''' <summary>
    ''' Guards Dispose(Boolean) so that calling it more than once does no further work.
    ''' </summary>
    Private disposed As Boolean = False

    ''' <summary>
    ''' Read once in the constructor. After that it only supplies the connection values copied to
    ''' SbsHlpDb and the company name given to the logger.
    ''' </summary>
    Private gl_Settings As WsSettings = Nothing
    ''' <summary>
    ''' Used by every Catch block and by the not-found branches. It is created at the end of the
    ''' constructor, so it is available to all public methods once construction succeeds.
    ''' </summary>
    Private gl_Log As SbsLogger = Nothing

    Public Sub New()
        gl_Settings = New WsSettings

        ' These values are assigned through the SbsHlpDb name and not through an instance, so each
        ' new SbsUtilities overwrites the same settings for every user of SbsHlpDb.
        SbsHlpDb.mDbVersao = gl_Settings.DBModo
        SbsHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        SbsHlpDb.mDbPassword = gl_Settings.DBPassword
        SbsHlpDb.mDbServer = gl_Settings.DBServer
        SbsHlpDb.mDbUserId = gl_Settings.DBUser
        ' Created only after the database values above are set, because the logger receives its
        ' connection string from SbsHlpDb at this point.
        gl_Log = New SbsLogger(SbsHlpDb.DbSysBuildConnectionString, gl_Settings.ApiEmpresa, "System")
    End Sub

    ''' <summary>
    ''' Sets the disposed flag. The managed-cleanup branch holds no code, so disposing releases
    ''' nothing held by this class.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            ' Free other state (managed objects).
            If disposing Then
            End If
        End If
        disposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this object after explicit disposal.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


    ''' <summary>
    ''' Returns the sales lines that match the customer (by tax number or code) and the article (by
    ''' code or description), limited by TopVendas. On failure it returns an error result with
    ''' whatever lines were already added.
    ''' </summary>
    Public Function LinhasVendaCliente(pIn As SbsUtlLinhasVendaClienteInput) As SbsUtlLinhasVendaClienteOutput

        Dim objResult As New SbsUtlLinhasVendaClienteOutput

        Try
            ' The empty second argument is passed unchanged. The filter values from pIn go
            ' straight to SbsHlpDb.LinhasVendaCliente, which builds the query.
            Dim dt As DataTable = SbsHlpDb.LinhasVendaCliente(pIn.TopVendas, "", pIn.NifCliente, pIn.CodigoCliente, pIn.CodigoArtigo, pIn.DescricaoArtigo)
            For Each row As DataRow In dt.Rows
                Dim LinhaVenda As New SbsUtlLinhasVendaCliente
                ' SbsHlpDb.NotNull substitutes the given default for a database null, so a null
                ' ANO becomes 0 and a null text column becomes "". CInt, CStr and CDbl then
                ' convert the value, and they still throw if a non-null value cannot be converted.
                LinhaVenda.Ano = CInt(SbsHlpDb.NotNull(row("ANO"), 0))
                LinhaVenda.ArtCodigo = CStr(SbsHlpDb.NotNull(row("ARTCODIGO"), ""))
                LinhaVenda.ArtDescr = CStr(SbsHlpDb.NotNull(row("ARTDESCR"), ""))
                LinhaVenda.CliCodigo = CStr(SbsHlpDb.NotNull(row("CLICODIGO"), ""))
                LinhaVenda.CliNome = CStr(SbsHlpDb.NotNull(row("CLINOME"), ""))
                ' The date is kept as text in whatever form CStr gives it, not as a Date.
                LinhaVenda.Data = CStr(SbsHlpDb.NotNull(row("DATA"), ""))
                LinhaVenda.NumDocumento = CInt(SbsHlpDb.NotNull(row("NNUMDOC"), 0))
                LinhaVenda.NumLinha = CInt(SbsHlpDb.NotNull(row("NUMLINHA"), 0))
                LinhaVenda.PrUnit = CDbl(SbsHlpDb.NotNull(row("PRUNIT"), 0))
                LinhaVenda.PrUnitLiquido = CDbl(SbsHlpDb.NotNull(row("PRUNITLIQ"), 0))
                LinhaVenda.Quant = CDbl(SbsHlpDb.NotNull(row("QUANT"), 0))
                LinhaVenda.Serie = CStr(SbsHlpDb.NotNull(row("SERIE"), ""))
                LinhaVenda.TipoDocumento = CStr(SbsHlpDb.NotNull(row("TPDOC"), ""))
                LinhaVenda.ValorLinha = CDbl(SbsHlpDb.NotNull(row("VALOR"), 0))
                ' The line discount is copied as text, not as a number, so a compound form such as
                ' "10+5" is kept as it is.
                LinhaVenda.DescontoLinha = CStr(SbsHlpDb.NotNull(row("DESCONTO"), ""))

                ' A row is added only after all its fields are set, so a conversion error in a row
                ' leaves the rows before it in Linhas.
                objResult.Linhas.Add(LinhaVenda)
            Next

        Catch ex As Exception
            ' This error pattern repeats in every public method: mark the result as an error,
            ' prefix the method name to the message, keep the HResult and log it. The caller then
            ' gets a result object and never an exception.
            objResult.Type = EnumResultType.error
            objResult.Message = "LinhasVendaCliente Erro:: " & ex.Message
            ' HResult is the numeric code of the exception, which lets callers tell failures apart
            ' without parsing Message.
            objResult.Erro = ex.HResult

            ' Only one level of inner exception is appended. Deeper causes are not included in the
            ' message.
            If Not IsNothing(ex.InnerException) Then
                objResult.Message &= vbCrLf & ex.InnerException.Message
            End If
            ' The True argument is passed on every error entry in this class.
            gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        ' Returned on both success and failure, so callers must check Type before trusting Linhas.
        Return objResult
    End Function

    ''' <summary>
    ''' Returns customer order lines for one article, limited by TopEncomendas. The fields are
    ''' mapped in the same way as the sales lines, plus the reserved quantity.
    ''' </summary>
    Public Function LinhasEncomendasClienteArtigo(pIn As SbsUtlLinhasEncomendasClienteInput) As SbsUtlLinhasEncomendasClienteOutput

        Dim objResult As New SbsUtlLinhasEncomendasClienteOutput

        Try
            ' Only the article code is used as a filter. No customer is passed even though each
            ' row carries customer fields.
            Dim dt As DataTable = SbsHlpDb.LinhasEncomendasClienteArtigo(pIn.TopEncomendas, "", pIn.CodigoArtigo)
            For Each row As DataRow In dt.Rows
                Dim LinhaEncomenda As New SbsUtlLinhasEncomendasCliente
                LinhaEncomenda.Ano = CInt(SbsHlpDb.NotNull(row("ANO"), 0))
                LinhaEncomenda.CliCodigo = CStr(SbsHlpDb.NotNull(row("CLICODIGO"), ""))
                LinhaEncomenda.CliNome = CStr(SbsHlpDb.NotNull(row("CLINOME"), ""))
                LinhaEncomenda.Data = CStr(SbsHlpDb.NotNull(row("DATA"), ""))
                LinhaEncomenda.NumDocumento = CInt(SbsHlpDb.NotNull(row("NNUMDOC"), 0))
                LinhaEncomenda.NumLinha = CInt(SbsHlpDb.NotNull(row("NUMLINHA"), 0))
                LinhaEncomenda.Quant = CDbl(SbsHlpDb.NotNull(row("QUANT"), 0))
                LinhaEncomenda.Serie = CStr(SbsHlpDb.NotNull(row("SERIE"), ""))
                LinhaEncomenda.TipoDocumento = CStr(SbsHlpDb.NotNull(row("TPDOC"), ""))
                ' QTDRES is read as a Double like the other quantities. A null reserved quantity
                ' becomes 0.
                LinhaEncomenda.QuantReservada = CDbl(SbsHlpDb.NotNull(row("QTDRES"), 0))

                objResult.Linhas.Add(LinhaEncomenda)
            Next
        Catch ex As Exception
            objResult.Type = EnumResultType.error
            objResult.Message = "LinhasEncomendasClienteArtigo Erro:: " & ex.Message
            objResult.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then
                objResult.Message &= vbCrLf & ex.InnerException.Message
            End If

            gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Returns purchase lines for one article, limited by TopCompras. Each line carries the
    ''' supplier in place of the customer.
    ''' </summary>
    Public Function LinhasCompraArtigo(pIn As SbsUtlLinhasComprasArtigoInput) As SbsUtlLinhasComprasArtigoOutput

        Dim objResult As New SbsUtlLinhasComprasArtigoOutput

        Try
            ' As in the other line queries, the empty second argument is passed unchanged to the
            ' SbsHlpDb query.
            Dim dt As DataTable = SbsHlpDb.LinhasCompraArtigo(pIn.TopCompras, "", pIn.CodigoArtigo)

            For Each row As DataRow In dt.Rows
                Dim LinhaCompraArtigo As New SbsUtlLinhasComprasArtigo
                LinhaCompraArtigo.Ano = CInt(SbsHlpDb.NotNull(row("ANO"), 0))
                LinhaCompraArtigo.ForCodigo = CStr(SbsHlpDb.NotNull(row("FORCODIGO"), ""))
                LinhaCompraArtigo.ForNome = CStr(SbsHlpDb.NotNull(row("FORNOME"), ""))
                LinhaCompraArtigo.Data = CStr(SbsHlpDb.NotNull(row("DATA"), ""))
                LinhaCompraArtigo.NumDocumento = CInt(SbsHlpDb.NotNull(row("NNUMDOC"), 0))
                LinhaCompraArtigo.NumLinha = CInt(SbsHlpDb.NotNull(row("NUMLINHA"), 0))
                LinhaCompraArtigo.Quant = CDbl(SbsHlpDb.NotNull(row("QUANT"), 0))
                LinhaCompraArtigo.Serie = CStr(SbsHlpDb.NotNull(row("SERIE"), ""))
                LinhaCompraArtigo.TipoDocumento = CStr(SbsHlpDb.NotNull(row("TPDOC"), ""))
                ' VNUMDOC is kept as text because it holds the supplier's own document number,
                ' which need not be numeric.
                LinhaCompraArtigo.VossoNumDocumento = CStr(SbsHlpDb.NotNull(row("VNUMDOC"), ""))

                objResult.Linhas.Add(LinhaCompraArtigo)
            Next
        Catch ex As Exception
            objResult.Type = EnumResultType.error
            objResult.Message = "LinhasCompraArtigo Erro:: " & ex.Message
            objResult.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then
                objResult.Message &= vbCrLf & ex.InnerException.Message
            End If

            gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Returns supplier order lines for one article, limited by TopEncomendas. The error handling
    ''' matches the other line queries.
    ''' </summary>
    Public Function LinhasEncomendasFornecedorArtigo(pIn As SbsUtlLinhasEncomendasFornecedorInput) As SbsUtlLinhasEncomendasFornecedorOutput

        Dim objResult As New SbsUtlLinhasEncomendasFornecedorOutput

        Try
            ' The query is filtered by article code only.
            Dim dt As DataTable = SbsHlpDb.LinhasEncomendasFornecedorArtigo(pIn.TopEncomendas, "", pIn.CodigoArtigo)
            For Each row As DataRow In dt.Rows
                Dim LinhaEncomenda As New SbsUtlLinhasEncomendasFornecedor
                LinhaEncomenda.Ano = CInt(SbsHlpDb.NotNull(row("ANO"), 0))
                LinhaEncomenda.Data = CStr(SbsHlpDb.NotNull(row("DATA"), ""))
                LinhaEncomenda.NumDocumento = CInt(SbsHlpDb.NotNull(row("NNUMDOC"), 0))
                LinhaEncomenda.NumLinha = CInt(SbsHlpDb.NotNull(row("NUMLINHA"), 0))
                LinhaEncomenda.Quant = CDbl(SbsHlpDb.NotNull(row("QUANT"), 0))
                LinhaEncomenda.Serie = CStr(SbsHlpDb.NotNull(row("SERIE"), ""))
                LinhaEncomenda.TipoDocumento = CStr(SbsHlpDb.NotNull(row("TPDOC"), ""))
                LinhaEncomenda.ForCodigo = CStr(SbsHlpDb.NotNull(row("FORCODIGO"), ""))
                LinhaEncomenda.ForNome = CStr(SbsHlpDb.NotNull(row("FORNOME"), ""))

                objResult.Linhas.Add(LinhaEncomenda)
            Next
        Catch ex As Exception
            objResult.Type = EnumResultType.error
            objResult.Message = "LinhasEncomendasFornecedorArtigo Erro:: " & ex.Message
            objResult.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then
                objResult.Message &= vbCrLf & ex.InnerException.Message
            End If

            gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Returns one entry per row from SbsHlpDb.PendentesCliente for the customer, each entry
    ''' pairing a total with a carteira description. An unknown customer gives an empty list, not an
    ''' error.
    ''' </summary>
    Public Function PendentesCliente(pIn As SbsUtlPendentesClienteInput) As SbsUtlPendentesClienteOutput

        Dim objResult As New SbsUtlPendentesClienteOutput
        Try
            ' Only the customer code is passed. Grouping and summing happen inside the query, not
            ' here.
            Dim dt As DataTable = SbsHlpDb.PendentesCliente(pIn.CodigoCliente)

            For Each row As DataRow In dt.Rows
                Dim InfoCarteira As New SbsUtlPendentesClienteCarteira
                ' A null total is reported as 0 rather than skipped, so an entry always appears
                ' for each returned row.
                InfoCarteira.Total = CDbl(SbsHlpDb.NotNull(row("TOTAL"), 0))
                InfoCarteira.CarteiraDescricao = CStr(SbsHlpDb.NotNull(row("CARTEIRA"), ""))

                objResult.Linhas.Add(InfoCarteira)
            Next
        Catch ex As Exception
            objResult.Type = EnumResultType.error
            objResult.Message = "PendentesCliente Erro:: " & ex.Message
            objResult.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then
                objResult.Message &= vbCrLf & ex.InnerException.Message
            End If

            gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        Return objResult
    End Function

    ''' <summary>
    ''' Returns one entry per warehouse row for an article, each holding the stock figures read from
    ''' that row.
    ''' </summary>
    Public Function ExistenciasNosArmazens(pIn As SbsUtlExistenciasNosArmazensInput) As SbsUtlExistenciasNosArmazensOutput

        Dim objResult As New SbsUtlExistenciasNosArmazensOutput
        Try
            ' An unknown article gives an empty list, because the loop simply has no rows to copy.
            Dim dt As DataTable = SbsHlpDb.ExistenciasNosArmazens(pIn.CodigoArtigo)
            For Each row As DataRow In dt.Rows
                Dim itmExiste As New SbsUtlExistenciasArmazens
                itmExiste.Armazem = CStr(SbsHlpDb.NotNull(row("ARMAZEM"), ""))
                ' Each figure is taken from its own column. None is calculated here, so their
                ' consistency depends on the query.
                itmExiste.Disponivel = CDbl(SbsHlpDb.NotNull(row("DISPONIVEL"), 0))
                itmExiste.EncomendasClientes = CDbl(SbsHlpDb.NotNull(row("ARMENCCL"), 0))
                itmExiste.EncomendasFornecedores = CDbl(SbsHlpDb.NotNull(row("ARMENCFO"), 0))
                itmExiste.Existencia = CDbl(SbsHlpDb.NotNull(row("EXISTENC"), 0))
                itmExiste.ExistenciaAPrazo = CDbl(SbsHlpDb.NotNull(row("PRAZO"), 0))
                itmExiste.Reservadas = CDbl(SbsHlpDb.NotNull(row("STRESENC"), 0))
                objResult.Linhas.Add(itmExiste)
            Next
        Catch ex As Exception
            objResult.Type = EnumResultType.error
            objResult.Message = "ExistenciasNosArmazens Erro:: " & ex.Message
            objResult.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then
                objResult.Message &= vbCrLf & ex.InnerException.Message
            End If

            gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        Return objResult
    End Function

    ''' <summary>
    ''' Fills the article's family, group, prices and stock, and works out the VAT multiplier from
    ''' the VAT regime and the article's VAT code. The price with VAT is rounded to two decimals.
    ''' </summary>
    Public Function ArtigosInfo(pIn As SbsUtlArtigoInfoInput) As SbsUtlArtigoInfoOutput

        Dim objResult As New SbsUtlArtigoInfoOutput
        Dim RegimeIVA As String = String.Empty
        ' This fixed factor is used whenever no regime code is known or the regime code is not
        ' found.
        Dim ArtigoIVA As Double = 1.23
        Dim ArtigoTIVA As Integer = 0

        Try

            ' A regime given by the caller takes precedence over the company default read below.
            If pIn.RegimeIVA.Length > 0 Then
                RegimeIVA = pIn.RegimeIVA
            Else
                ' The company default is read only when the caller gives no regime. If that table
                ' is empty, RegimeIVA stays "", which later selects the fixed factor.
                Dim dt1 As DataTable = SbsHlpDb.ParametrosEmpresaGet()
                If dt1.Rows.Count > 0 Then
                    Dim row As DataRow = dt1.Rows(0)
                    RegimeIVA = CStr(SbsHlpDb.NotNull(row("REGIVANC"), ""))
                End If
            End If

            ' Doubling any single quote keeps the article code inside the quoted literal of the
            ' filter string.
            Dim dt As DataTable = SbsHlpDb.ArtigosGenericQueryAllFields("A.CODIGO='" & Replace(pIn.CodigoArtigo, "'", "''") & "'", "A.CODIGO")
            If dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                objResult.Artigo.Familia = CStr(SbsHlpDb.NotNull(row("FAMILIA"), ""))
                objResult.Artigo.Grupo = CStr(SbsHlpDb.NotNull(row("GRUPO"), ""))
                objResult.Artigo.PVPSemIVA = CDbl(SbsHlpDb.NotNull(row("PVPSIVA"), 0))
                objResult.Artigo.SubFamilia = CStr(SbsHlpDb.NotNull(row("SUBFAMIL"), ""))
                objResult.Artigo.StockDisponivel = CDbl(SbsHlpDb.NotNull(row("STDISP"), 0))
                objResult.Artigo.UltimoPrcCompra = CDbl(SbsHlpDb.NotNull(row("ULTPRCOM"), 0))
                ' The article's VAT code chooses which of the regime's TX1 to TX4 columns applies.
                ArtigoTIVA = CInt(SbsHlpDb.NotNull(row("IVA"), 0))
                ' With no regime from the caller or the company, the regime table is not read at
                ' all.
                If RegimeIVA.Length = 0 Then
                    objResult.Artigo.TaxaIVA = ArtigoIVA
                Else
                    ' The same quote doubling is applied to the regime code before it goes into
                    ' the filter text.
                    Dim dt2 As DataTable = SbsHlpDb.RegimesIvaGenericQuery("CODIGO='" & Replace(RegimeIVA, "'", "''") & "'", "")
                    If dt2.Rows.Count > 0 Then
                        Dim row2 As DataRow = dt2.Rows(0)
                        Select Case ArtigoTIVA
                            Case 1
                                ' A percentage rate becomes a multiplier: for example, TX1 = 6
                                ' gives 6/100 + 1 = 1.06. A null rate gives 0/100 + 1 = 1, meaning
                                ' no VAT.
                                objResult.Artigo.TaxaIVA = CDbl(SbsHlpDb.NotNull(row2("TX1"), 0) / 100 + 1)
                            Case 2
                                objResult.Artigo.TaxaIVA = CDbl(SbsHlpDb.NotNull(row2("TX2"), 0) / 100 + 1)
                            Case 3
                                objResult.Artigo.TaxaIVA = CDbl(SbsHlpDb.NotNull(row2("TX3"), 0) / 100 + 1)
                            Case 4
                                objResult.Artigo.TaxaIVA = CDbl(SbsHlpDb.NotNull(row2("TX4"), 0) / 100 + 1)
                            Case Else
                                ' Any other code, such as 0 for an exempt article, carries no VAT.
                                objResult.Artigo.TaxaIVA = 1
                        End Select
                    Else
                        ' A regime code that matches no row falls back to the fixed factor rather
                        ' than to 1.
                        objResult.Artigo.TaxaIVA = ArtigoIVA
                    End If
                End If
                ' For example, PVPSemIVA 10 with a factor of 1.06 gives Math.Round(10.6, 2) =
                ' 10.6.
                objResult.Artigo.PVPComIVA = Math.Round(objResult.Artigo.PVPSemIVA * objResult.Artigo.TaxaIVA, 2)
            Else
                ' This path sets no Erro code and leaves every article field at its default.
                objResult.Type = EnumResultType.error
                objResult.Message = "ArtigosInfo Erro:: Artigo <" & pIn.CodigoArtigo & "> não existe."
                gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
            End If
        Catch ex As Exception
            objResult.Type = EnumResultType.error
            objResult.Message = "ArtigosInfo Erro:: " & ex.Message
            objResult.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then
                objResult.Message &= vbCrLf & ex.InnerException.Message
            End If

            gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        Return objResult
    End Function

    ''' <summary>
    ''' Applies the requested discount and then the customer's stored compound discount, one after
    ''' the other, to the net unit price. It returns unit and total values with and without VAT,
    ''' each rounded to two decimals.
    ''' </summary>
    Public Function SimulaPreco(pIn As SbsUtlSimulaPrecosInput) As SbsUtlSimulaPrecosOutput

        Dim DescontoCliente As String = String.Empty
        Dim objResult As New SbsUtlSimulaPrecosOutput
        Try
            ' If the customer code is not found, DescontoCliente stays "", which
            ' CalcularDescontoComposto turns into 0, so only the requested discount applies.
            Dim dt As DataTable = SbsHlpDb.ClientesGenericQueryLight("C.CODIGO='" & Replace(pIn.CodCliente, "'", "''") & "'", "C.CODIGO")

            If dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                DescontoCliente = CStr(SbsHlpDb.NotNull(row("DESCCOMP"), ""))
            Else
            End If

            ' Any exception thrown while parsing a discount reaches the Catch below and becomes an
            ' error result.
            Dim _dDesconto As Double = CalcularDescontoComposto(pIn.Desconto)
            Dim _dCliente As Double = CalcularDescontoComposto(DescontoCliente)

            ' Totals are built from the unrounded unit price, so they can differ by a cent from
            ' the rounded unit price times the quantity. For example, with Quantidade 2, PvpSemIVA
            ' 10, Desconto "10" and no customer discount: 2 × 10 × 0.9 = 18.
            objResult.ValTotalSemIVA = Math.Round(pIn.Quantidade * pIn.PvpSemIVA * (1 - (_dDesconto / 100)) * (1 - (_dCliente / 100)), 2)
            objResult.PrcUnitSemIVA = Math.Round(pIn.PvpSemIVA * (1 - (_dDesconto / 100)) * (1 - (_dCliente / 100)), 2)
            ' TxIVA is a multiplier, not a percentage: 9 × 1.23 gives 11.07, and the matching
            ' total is 22.14.
            objResult.PrcUnitComIVA = Math.Round((pIn.PvpSemIVA * (1 - (_dDesconto / 100)) * (1 - (_dCliente / 100))) * pIn.TxIVA, 2)
            objResult.ValTotalComIVA = Math.Round(pIn.Quantidade * pIn.PvpSemIVA * (1 - (_dDesconto / 100)) * (1 - (_dCliente / 100)) * pIn.TxIVA, 2)

        Catch ex As Exception
            objResult.Type = EnumResultType.error
            objResult.Message = "SimulaPreco Erro:: " & ex.Message
            objResult.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then
                objResult.Message &= vbCrLf & ex.InnerException.Message
            End If

            gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        Return objResult
    End Function

    ''' <summary>
    ''' Turns a discount string such as "10+5" into one equivalent percentage by applying each part
    ''' to what the earlier parts left. Text that contains any character other than digits, dot,
    ''' comma or plus yields 0.
    ''' </summary>
    Private Function CalcularDescontoComposto(texto As String) As Double
        Dim resultado As Double = 0.0
        Dim _dDesc As Double = 0
        Dim i As Integer
        Dim s() As String
        Try
            resultado = 0.0
            ' An empty or Nothing text skips the character check. The Split below then yields a
            ' single empty part, which becomes 0.
            If Len(texto) > 0 Then
                ' Decimal commas become dots before the check, so the comma in the allowed set no
                ' longer matches anything.
                texto = Replace(texto, ",", ".")
                For i = 1 To Len(texto)
                    ' Mid and InStr are 1-based. InStr returns 0 when the character is not in the
                    ' allowed set, for example "%".
                    If InStr("0123456789.,+", Mid(texto, i, 1)) = 0 Then
                        '// Isto assim para o caso de o desconto ser uma percentagem
                        resultado = -1
                        Exit For
                    End If
                Next
            End If
            ' The value -1 marks rejected text. That path skips the calculation, and the Finally
            ' block turns the -1 into 0.
            If resultado <> -1 Then
                _dDesc = 100
                resultado = 0
                ' Each part is applied in turn to the share still left undiscounted, which starts
                ' at 100.
                s = Split(texto, "+")
                For i = 0 To UBound(s)
                    ' Empty parts, as in "10++5" or a trailing "+", count as a 0% step.
                    If s(i) = "" Then s(i) = "0"
                    ' Invariant culture makes the dot the decimal separator whatever the machine's
                    ' locale. Text such as "1.2.3" passes the character check but throws here.
                    resultado = Double.Parse(s(i), Globalization.CultureInfo.InvariantCulture)
                    resultado = resultado / 100
                    resultado = _dDesc * resultado
                    ' For "10+5": 100 × 0.10 = 10 leaves 90, and 90 × 0.05 = 4.5 leaves 85.5, so
                    ' the result is 100 − 85.5 = 14.5.
                    _dDesc = _dDesc - resultado
                Next
                ' A single part above 100, such as "150", leaves −50 and gives 150. Only negative
                ' results are changed below.
                resultado = 100 - _dDesc
            End If
        Catch ex As Exception
            ' Rethrowing passes the error on. The Finally block still runs first, but the caller
            ' receives the exception, not the value.
            Throw ex
        Finally
            ' This clamp applies only to negative values such as the -1 marker. It assigns the
            ' return value through the function name.
            If resultado < 0 Then resultado = 0
            CalcularDescontoComposto = resultado
        End Try
    End Function

    ''' <summary>
    ''' Loads one customer with its web attributes and copies every field into the output. A missing
    ''' customer and a failed copy are both reported as errors.
    ''' </summary>
    Public Function Cliente(ByVal pIn As SbsUtlClienteInput) As SbsUtlClienteOutput

        Dim objResult As New SbsUtlClienteOutput
        Try
            ' The column name is bracketed, and single quotes in the code are doubled before the
            ' code is placed in the literal.
            Dim sWhere As String = "C.[CODIGO]='" & Replace(pIn.CodCliente, "'", "''") & "'"
            ' The arguments "" and 0 are passed as given, together with the web attribute set.
            Dim dt As DataTable = SbsHlpDb.ClientesGenericQuery(sWhere, "", 0, SbsHlpDb.Atributos.WebAtributos)

            If dt.Rows.Count > 0 Then
                Dim row As DataRow = dt.Rows(0)
                ' The copy writes straight into objResult.Cliente, so fields set before a failure
                ' stay on the returned object.
                Dim r As SbsResult = CopyClienteFromGCRowToEntity(row, objResult.Cliente)
                ' The copy routine has already logged its own failure, so this branch adds only
                ' the context and does not log again.
                If r.Type <> EnumResultType.success Then
                    objResult.Type = EnumResultType.error
                    objResult.Erro = r.Erro
                    objResult.Message = "Cliente Erro:: Cliente <" & pIn.CodCliente & "> erro na leitura." & vbCrLf & r.Message
                End If
            Else
                objResult.Type = EnumResultType.error
                objResult.Message = "Cliente Erro:: Cliente <" & pIn.CodCliente & "> não existe."
                gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
            End If
        Catch ex As Exception
            objResult.Type = EnumResultType.error
            objResult.Message = "Cliente Erro:: " & ex.Message
            objResult.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then
                objResult.Message &= vbCrLf & ex.InnerException.Message
            End If

            gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        Return objResult
    End Function

    ''' <summary>
    ''' Copies one customer row into the given entity field by field. Any conversion error stops the
    ''' copy and is returned as an error result and logged, without being thrown.
    ''' </summary>
    Private Function CopyClienteFromGCRowToEntity(row As DataRow, Cli As SbsUtlCliente) As SbsResult
        Dim objResult As New SbsResult

        Try

            ' The default here is the number 0, so a null code becomes the text "0", not "".
            Cli.Codigo = CStr(SbsHlpDb.NotNull(row("CODIGO"), 0))
            Cli.Numero = CInt(SbsHlpDb.NotNull(row("NUMERO"), 0))
            Cli.CodigoPostal = CStr(SbsHlpDb.NotNull(row("CDPOSTAL"), ""))
            Cli.DescontoCabecalho = CDbl(SbsHlpDb.NotNull(row("DESCCAB"), 0))
            ' A null compound discount also becomes "0", which CalcularDescontoComposto reads as a
            ' 0% discount.
            Cli.DescontoComposto = CStr(SbsHlpDb.NotNull(row("DESCCOMP"), 0))
            Cli.DataUltAlteracao = CType(SbsHlpDb.NotNull(row("DBTS"), ""), Byte())
            Cli.Email = CStr(SbsHlpDb.NotNull(row("EMAIL"), ""))
            Cli.Fax = CStr(SbsHlpDb.NotNull(row("FAX"), ""))
            Cli.Grupo = CStr(SbsHlpDb.NotNull(row("GRUPO"), ""))
            ' INACTIVO is compared directly, without the NotNull default used for the other
            ' columns.
            Cli.Inactivo = CBool(IIf(row("INACTIVO") = True, True, False))
            Cli.LinhaPrecos = CInt(SbsHlpDb.NotNull(row("TPPRECO"), 0))
            Cli.Localidade = CStr(SbsHlpDb.NotNull(row("LOCAL"), ""))
            Cli.Morada = CStr(SbsHlpDb.NotNull(row("MORADA"), ""))
            Cli.Nome = CStr(SbsHlpDb.NotNull(row("NOME"), ""))
            Cli.NumeroContribuinte = CStr(SbsHlpDb.NotNull(row("NCONTRIB"), ""))
            Cli.Observacoes = CStr(SbsHlpDb.NotNull(row("OBSERV"), ""))
            Cli.ObservacoesComplementares = CStr(SbsHlpDb.NotNull(row("OBS2"), ""))
            Cli.Pais = CStr(SbsHlpDb.NotNull(row("PAIS"), ""))
            Cli.PaisDescr = CStr(SbsHlpDb.NotNull(row("PAISDESCR"), ""))
            Cli.PassWord = CStr(SbsHlpDb.NotNull(row("PASSWORD"), ""))
            Cli.Plafond = CDbl(SbsHlpDb.NotNull(row("PLAFOND"), 0))
            Cli.RegraVencimento = CStr(SbsHlpDb.NotNull(row("REGVCT"), ""))
            Cli.Sitio = CStr(SbsHlpDb.NotNull(row("SITIO"), ""))
            Cli.Telefone = CStr(SbsHlpDb.NotNull(row("TELEF"), ""))
            Cli.TeleMovel = CStr(SbsHlpDb.NotNull(row("TELEX"), ""))
            Cli.UserId = CStr(SbsHlpDb.NotNull(row("USERID"), ""))
            Cli.Vendedor = CStr(SbsHlpDb.NotNull(row("VENDEDOR"), ""))
            Cli.VendedorDescr = CStr(SbsHlpDb.NotNull(row("VENDEDORDESCR"), ""))
            Cli.ZonaGeografica = CStr(SbsHlpDb.NotNull(row("ZONAGEO"), ""))
            Cli.ZonaGeograficaDescr = CStr(SbsHlpDb.NotNull(row("ZONAGEOGRAFICADESCR"), ""))

        Catch ex As Exception
            objResult.Type = EnumResultType.error
            objResult.Erro = ex.HResult
            objResult.Message = "CopyClienteFromGCRowToEntity Erro:: " & ex.Message

            If Not IsNothing(ex.InnerException) Then
                objResult.Message &= vbCrLf & ex.InnerException.Message
            End If

            ' This is the only place a copy failure is logged. Cliente relies on that and only
            ' adds its own message.
            gl_Log.WriteEntry(objResult.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try

        Return objResult
    End Function

End Class
