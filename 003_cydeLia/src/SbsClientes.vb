Imports System.Data.SqlClient
Imports lorreTia

''' <summary>
''' Customer service layer. Read methods query the database through SbsHlpDb and map each DataRow
''' into SbsCliente or statement entities. Write methods go through an SbsApi session: Inicializar,
''' read a late-bound customer object, copy fields onto it, insert or alter it, then release it and
''' call Terminar. Each public method reports failure inside the object it returns (Type, Erro,
''' Message) instead of throwing, and writes INI and FIM log entries around its work.
''' </summary>
Public Class SbsClientes
    Implements IDisposable

    ''' <summary>
    ''' The dispose pattern's only flag. The class holds no handles of its own, because each SbsApi
    ''' session is opened and ended inside a single method.
    ''' </summary>
    Private disposed As Boolean = False
    ''' <summary>
    ''' Both branches are empty, so disposing only sets the flag. A second call leaves the same
    ''' state as the first.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' Free other state (managed objects).
            End If
            ' Free your own state (unmanaged objects).
            ' Set large fields to null.
        End If
        ' The flag is set unconditionally, so repeated Dispose calls are harmless.
        Me.disposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' First token constant, compared with mServiceClient. When it matches, ClienteBuildNewCodigo
    ''' draws codes from the 60000–69999 range, ClienteCreate copies the new Codigo into SufixoCtb,
    ''' and ClienteInsertEx accepts an empty Nif.
    ''' </summary>
    Private cServClientEldara As String = "{DB462E36-06B3-4AC3-BE81-253D435B1E03}"
    ''' <summary>
    ''' Second token constant, compared with mServiceClient. When it matches, ClienteBuildNewCodigo
    ''' builds W-prefixed codes and sets a separate Numero.
    ''' </summary>
    Private cServClientNorledexNew As String = "{79316A4D-FC37-47B8-89D6-4B31F24AF9AE}"
    ''' <summary>
    ''' Set only by the constructor that takes tokenclient. With the parameterless constructor it
    ''' stays Nothing, which matches neither token, so each Select Case on it takes the Case Else
    ''' path.
    ''' </summary>
    Private mServiceClient As String
    ''' <summary>
    ''' Created by each constructor and read for the database connection, API credentials, default
    ''' customer code and log level.
    ''' </summary>
    Private gl_Settings As WsSettings = Nothing
    ''' <summary>
    ''' Logger whose connection is built from the shared SbsHlpDb settings, so it must be created
    ''' after those are assigned.
    ''' </summary>
    Private gl_Log As SbsLogger = Nothing

    ''' <summary>
    ''' Construct 
    ''' </summary>
    Public Sub New()
        ' Settings load first because the SbsHlpDb assignments below read from them.
        gl_Settings = New WsSettings
        ' These are assigned on SbsHlpDb itself rather than on this instance. Constructing any
        ' SbsClientes therefore replaces the database target for all later SbsHlpDb calls.
        SbsHlpDb.mDbVersao = gl_Settings.DBModo
        SbsHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        SbsHlpDb.mDbPassword = gl_Settings.DBPassword
        SbsHlpDb.mDbServer = gl_Settings.DBServer
        SbsHlpDb.mDbUserId = gl_Settings.DBUser
        ' Must follow the five assignments above, since DbSysBuildConnectionString composes the
        ' logger's connection from them.
        gl_Log = New SbsLogger(SbsHlpDb.DbSysBuildConnectionString, gl_Settings.ApiEmpresa, "System")
    End Sub
    ''' <summary>
    ''' Same setup as the parameterless constructor, plus the service-client token. That token
    ''' selects per-deployment rules in ClienteBuildNewCodigo, ClienteCreate and ClienteInsertEx.
    ''' </summary>
    Public Sub New(tokenclient As String)
        gl_Settings = New WsSettings
        mServiceClient = tokenclient
        SbsHlpDb.mDbVersao = gl_Settings.DBModo
        SbsHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        SbsHlpDb.mDbPassword = gl_Settings.DBPassword
        SbsHlpDb.mDbServer = gl_Settings.DBServer
        SbsHlpDb.mDbUserId = gl_Settings.DBUser
        gl_Log = New SbsLogger(SbsHlpDb.DbSysBuildConnectionString, gl_Settings.ApiEmpresa, "System")

    End Sub

    ''' <summary>
    ''' Lists a customer's pending documents between two dates, one entry per row returned by
    ''' SbsHlpDb.ClienteExtratoPendentes; the date strings are passed through unchanged. An empty
    ''' table gives an empty list. A failure appends one error entry after any rows already mapped.
    ''' </summary>
    Public Function ClienteExtratoPendentesGet(cliente As String,
                                               datainicial As String,
                                               datafinal As String) As List(Of SbsClienteExtratoPendentes)

        Dim result As New List(Of SbsClienteExtratoPendentes)
        Dim iSearchString As String = String.Empty
        Dim tbl As DataTable
        ' The last argument is True only when LogTipo is EmDebug, so INI and FIM traces depend on
        ' the log level. Error entries pass True directly.
        gl_Log.WriteEntry("ClienteExtratoPendentesGet INI " &
                          " cliente=" & cliente &
                          " datainicial=" & datainicial &
                          " datafinal=" & datafinal,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)

        Try

            tbl = SbsHlpDb.ClienteExtratoPendentes(cliente, datainicial, datafinal)
            For Each _RecLine As DataRow In tbl.Rows
                Dim NewCli As New SbsClienteExtratoPendentes
                NewCli.Erro = 0
                NewCli.Message = ""
                ' Type starts as error and becomes success only after every field is mapped. A
                ' column that throws leaves the loop through the Catch, so a partly filled entry
                ' is never added.
                NewCli.Type = EnumResultType.error
                ' NotNull supplies 0 or "" for DBNull columns, so missing values arrive as zero
                ' amounts and empty strings rather than as errors.
                NewCli.CarteiraCodigo = SbsHlpDb.NotNull(_RecLine("DOCCARTEIRACOD"), 0)
                NewCli.CarteiraDescricao = SbsHlpDb.NotNull(_RecLine("DOCCARTEIRANOME"), "")
                NewCli.DataDocumento = SbsHlpDb.NotNull(_RecLine("DATADOCUMENTO"), "")
                NewCli.DataPagamento = SbsHlpDb.NotNull(_RecLine("DATAPAGAMENTO"), "")
                NewCli.DataVencimento = SbsHlpDb.NotNull(_RecLine("DATAVENCIMENTO"), "")
                NewCli.Numero = SbsHlpDb.NotNull(_RecLine("DOCUMNUMERO"), 0)
                NewCli.NumSerieFormatado = SbsHlpDb.NotNull(_RecLine("DOCNUMSERIEFOR"), "")
                NewCli.Serie = SbsHlpDb.NotNull(_RecLine("DOCNUMSERIE"), "")
                NewCli.TipoDocumento = SbsHlpDb.NotNull(_RecLine("DOCUMTIPO"), "")
                NewCli.ValorDocumento = SbsHlpDb.NotNull(_RecLine("DOCUMENTOVALOR"), 0)
                NewCli.ValorPendente = SbsHlpDb.NotNull(_RecLine("DOCUMENTOVALORPENDENTE"), 0)
                NewCli.Type = EnumResultType.success
                result.Add(NewCli)
            Next
        Catch ex As Exception
            ' Rows mapped before the failure stay in result. This error entry is appended last, so
            ' callers must scan the list for an entry whose Type is error.
            Dim NewCli As New SbsClienteExtratoPendentes
            NewCli.Type = EnumResultType.error
            NewCli.Erro = ex.HResult
            NewCli.Message = "ClienteExtratoPendentesGet Erro:: " &
                             " cliente=" & cliente &
                             " datainicial=" & datainicial &
                             " datafinal=" & datafinal & vbCrLf &
                              ex.Message
            ' Appends the inner exception's message when there is one. The empty Then branch
            ' covers the case with no inner exception; the same shape recurs in every Catch below.
            If IsNothing(ex.InnerException) Then
            Else
                NewCli.Message = NewCli.Message & vbCrLf & ex.InnerException.Message
            End If
            result.Add(NewCli)
            gl_Log.WriteEntry(NewCli.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        ' The count includes the error entry when the Catch ran.
        gl_Log.WriteEntry("ClienteExtratoPendentesGet FIM " & " Numelem returned " & result.Count.ToString,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Extrato de Conta Corrente de Cliente
    ''' Devolve Lista com extrato  de conta corrente do cliente indicado para as datas indicadas e por carteira.
    ''' </summary>
    ''' <param name="Cliente">String: Codigo do Cliente</param>
    ''' <param name="DataInicial">String: Data inicial a que diz respeito o saldo a apresentar. Se vazio retorna os saldos dos ultimos 3 meses. Formato 'YYYY-MM-DD'</param>
    ''' <param name="DataFinal">String: Data final a que diz respeito o saldo a apresentar. Se vazio retorna os com a data de sistema.Formato 'YYYY-MM-DD'</param>
    ''' <returns>List(Types(SbsClienteExtratoConta)): Info of selected Cliente or empty if Error. To check the Result use the Result.Type member. If Type is 0 (success) no error occurs.</returns>
    ''' <remarks>
    ''' Extrato de Conta Corrente de Cliente
    ''' Devolve Lista com extrato  de conta corrente do cliente indicado para as datas indicadas e por carteira.
    ''' </remarks>
    Public Function ClienteExtratoHistoricoGet(cliente As String,
                                               datainicial As String,
                                               datafinal As String) As List(Of SbsClienteExtratoConta)

        ' For carteira codes 1 to 5, builds an optional opening-balance line followed by that
        ' carteira's movements, each carrying the running balance.
        Dim result As New List(Of SbsClienteExtratoConta)
        Dim iSearchString As String = String.Empty
        gl_Log.WriteEntry("ClienteExtratoHistoricoGet INI " &
                          " cliente=" & cliente &
                          " datainicial=" & datainicial &
                          " datafinal=" & datafinal,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)

        Try
            Dim i As Integer
            Dim tbl As New DataTable
            Dim tblHist As DataTable
            Dim searchSaldoAnterior As String

            Dim soma As Double = 0
            Dim deb As Double = 0
            Dim cre As Double = 0
            ' Key passed to SbsHlpDb.ClienteExtratoHistorico along with the customer and dates.
            ' Combining ApiUser with a new GUID makes it different on each call.
            Dim idSaldoAnterior = Guid.NewGuid.ToString()

            idSaldoAnterior = gl_Settings.ApiUser & idSaldoAnterior
            ' A GUID string is 36 characters, so the concatenation always exceeds 30 and is cut to
            ' its first 30. IIf evaluates both branches, and Substring(0, 30) always fits here for
            ' that reason. Example: a 5-character ApiUser keeps 25 GUID characters.
            idSaldoAnterior = IIf(idSaldoAnterior.Length > 30, idSaldoAnterior.Substring(0, 30), idSaldoAnterior)
            ' Hyphens are removed after the cut, so the final key is shorter than 30. With a
            ' 5-character ApiUser, the 25 GUID characters kept contain four hyphens, leaving a
            ' 26-character key.
            idSaldoAnterior = idSaldoAnterior.Replace("-", "")

            ' tbl goes in empty and is read afterwards for the opening balances; the returned
            ' table holds the movements. Both need DOCCARTEIRACOD. tbl also needs the
            ' DOCUMENTOVALORDEB, DOCUMENTOVALORCRE and DOCUMDESCONTO totals.
            tblHist = SbsHlpDb.ClienteExtratoHistorico(idSaldoAnterior, cliente, datainicial, datafinal, tbl)

            ' Only carteira codes 1 through 5 are reported. Rows with any other code, in either
            ' table, never reach the result.
            For i = 1 To 5
                Dim newcliex As SbsClienteExtratoConta
                ' Reset per carteira so each running balance starts from its own opening line, or
                ' from zero when that carteira has none.
                soma = 0
                searchSaldoAnterior = "DOCCARTEIRACOD=" & i.ToString
                ' Only the first matching row becomes the opening balance; further rows with the
                ' same code are ignored.
                Dim findrows As DataRow() = tbl.Select(searchSaldoAnterior)
                If findrows.Length > 0 Then
                    Dim _RecLineHist As DataRow = findrows(0)
                    newcliex = New SbsClienteExtratoConta
                    newcliex.Erro = 0
                    newcliex.Message = ""
                    newcliex.CarteiraCodigo = SbsHlpDb.NotNull(_RecLineHist("DOCCARTEIRACOD"), 0)
                    newcliex.CarteiraDescricao = SbsHlpDb.NotNull(_RecLineHist("DOCCARTEIRANOME"), "")
                    newcliex.TipoNumSerieFormatado = "Saldo Anterior"
                    newcliex.ValorDebito = SbsHlpDb.NotNull(_RecLineHist("DOCUMENTOVALORDEB"), 0)
                    newcliex.ValorCredito = SbsHlpDb.NotNull(_RecLineHist("DOCUMENTOVALORCRE"), 0)
                    newcliex.Desconto = SbsHlpDb.NotNull(_RecLineHist("DOCUMDESCONTO"), 0)
                    ' Each part is rounded to cents before subtracting, then the difference is
                    ' rounded again. Example: debit 100, credit 30, discount 5 gives Saldo 65,
                    ' marked D.
                    newcliex.Saldo = Math.Round(newcliex.ValorDebito, 2) - Math.Round(newcliex.ValorCredito, 2) - Math.Round(newcliex.Desconto, 2)
                    newcliex.Saldo = Math.Round(newcliex.Saldo, 2)
                    ' Positive gives D, negative gives C, and exactly zero leaves the marker
                    ' empty. The movement lines below use the same rule.
                    If newcliex.Saldo <> 0 Then
                        newcliex.SaldoDebitoCredito = IIf(newcliex.Saldo > 0, "D", "C")
                    Else
                        newcliex.SaldoDebitoCredito = ""
                    End If
                    ' The opening Saldo seeds the running total for this carteira's movements.
                    soma = newcliex.Saldo
                    newcliex.Numero = 0
                    newcliex.DataDocumento = ""
                    newcliex.DocumentoDescricao = ""
                    newcliex.Serie = ""
                    newcliex.TipoDocumento = ""
                    newcliex.VossoNumero = ""
                    newcliex.Type = EnumResultType.success
                    result.Add(newcliex)
                End If

                ' No sort expression is passed, so the running balance follows whatever order
                ' Select returns these rows in.
                findrows = tblHist.Select("DOCCARTEIRACOD=" & i.ToString)

                For Each _RecLine As DataRow In findrows
                    newcliex = New SbsClienteExtratoConta
                    newcliex.Erro = 0
                    newcliex.Message = ""
                    newcliex.CarteiraCodigo = SbsHlpDb.NotNull(_RecLine("DOCCARTEIRACOD"), 0)
                    newcliex.CarteiraDescricao = SbsHlpDb.NotNull(_RecLine("DOCCARTEIRANOME"), "")
                    newcliex.DataDocumento = SbsHlpDb.NotNull(_RecLine("DATADOCUMENTO"), "")
                    ' Keeps only the first ten characters, dropping any time part that follows the
                    ' date text.
                    If newcliex.DataDocumento.Length > 10 Then newcliex.DataDocumento = Mid(newcliex.DataDocumento, 1, 10)
                    newcliex.Serie = SbsHlpDb.NotNull(_RecLine("DOCNUMSERIE"), "")
                    newcliex.TipoDocumento = SbsHlpDb.NotNull(_RecLine("DOCUMTIPO"), "")
                    newcliex.Numero = SbsHlpDb.NotNull(_RecLine("DOCUMNUMERO"), 0)
                    newcliex.DocumentoDescricao = SbsHlpDb.NotNull(_RecLine("DOCUMTIPODESCRICAO"), "")
                    ' Builds a label such as "FT A/123" from TipoDocumento, Serie and Numero.
                    newcliex.TipoNumSerieFormatado = newcliex.TipoDocumento & " " & newcliex.Serie & "/" & newcliex.Numero.ToString
                    newcliex.VossoNumero = SbsHlpDb.NotNull(_RecLine("DOCUMVOSSONUM"), "")
                    newcliex.ValorDebito = SbsHlpDb.NotNull(_RecLine("DOCUMENTOVALORDEB"), 0)
                    newcliex.ValorCredito = SbsHlpDb.NotNull(_RecLine("DOCUMENTOVALORCRE"), 0)
                    newcliex.Desconto = SbsHlpDb.NotNull(_RecLine("DOCUMDESCONTO"), 0)
                    newcliex.ValorDebito = Math.Round(newcliex.ValorDebito, 2)
                    newcliex.ValorCredito = Math.Round(newcliex.ValorCredito, 2)
                    newcliex.Desconto = Math.Round(newcliex.Desconto, 2)

                    deb = 0
                    ' A debit adds to the balance. Only when the debit is zero is a credit
                    ' subtracted, together with its discount. A line with both zero changes
                    ' nothing, and a discount on a debit line is ignored. Example: balance 65,
                    ' then credit 50 with discount 2 gives 13, then a debit of 20 gives 33.
                    If newcliex.ValorDebito <> 0 Then
                        deb = newcliex.ValorDebito
                        soma = soma + deb
                    ElseIf newcliex.ValorCredito <> 0 Then
                        cre = newcliex.ValorCredito + newcliex.Desconto
                        soma = soma - cre
                    End If
                    ' Rounded after every line so fractions below a cent do not build up across a
                    ' long statement.
                    soma = Math.Round(soma, 2)
                    newcliex.Saldo = soma
                    If newcliex.Saldo <> 0 Then
                        newcliex.SaldoDebitoCredito = IIf(newcliex.Saldo > 0, "D", "C")
                    Else
                        newcliex.SaldoDebitoCredito = ""
                    End If
                    newcliex.Type = EnumResultType.success
                    result.Add(newcliex)
                Next
            Next

        Catch ex As Exception
            ' Lines produced before the failure are kept, and one error entry is appended after
            ' them.
            Dim NewCli As New SbsClienteExtratoConta
            NewCli.Type = EnumResultType.error
            NewCli.Erro = ex.HResult
            NewCli.Message = "ClienteExtratoHistoricoGet Erro:: " &
                             " cliente=" & cliente &
                             " datainicial=" & datainicial &
                             " datafinal=" & datafinal & vbCrLf &
                              ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                NewCli.Message = NewCli.Message & vbCrLf & ex.InnerException.Message
            End If
            result.Add(NewCli)
            gl_Log.WriteEntry(NewCli.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClienteExtratoHistoricoGet FIM " & " Numelem returned " & result.Count.ToString,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

#Region "Cliente Publicos"
    ''' <summary>
    ''' Devolve detalhe de Clientem conforme codigo indicado.
    ''' </summary>
    ''' <param name="Codigo">String: Codigo do Cliente</param>
    ''' <returns>Types(SbsCliente): Info of selected Cliente or empty if Error. To check the Result use the Result.Type member. If Type is 0 (success) no error occurs.</returns>
    ''' <remarks>
    ''' Devolve detalhe de Cliente conforme codigo indicado
    ''' </remarks>
    Public Function ClienteGet(Codigo As String) As SbsCliente
        ' Always returns a non-Nothing SbsCliente. Its Type distinguishes success, not found and
        ' read error.
        Dim result As SbsCliente = Nothing
        Dim iSearchString As String = String.Empty
        gl_Log.WriteEntry("ClienteGet INI " &
                          " Codigo=" & Codigo,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        result = New SbsCliente
        Try
            Dim tbl As DataTable
            ' Single quotes are doubled so the code stays inside the SQL literal: O'X becomes
            ' 'O''X'. The Por* lookups below use the same doubling.
            iSearchString = "C.[CODIGO]='" & Replace(Codigo, "'", "''") & "'"
            ' Only the first returned row is used, even if several match.
            tbl = SbsHlpDb.ClientesGenericQuery(iSearchString:=iSearchString, iMaxElem:=0, iAttachAtributos:=SbsHlpDb.Atributos.WebAtributos)
            If tbl.Rows.Count > 0 Then
                Dim _RecLine As DataRow = tbl.Rows(0)
                ' Fills result in place, since SbsCliente is a reference type. The returned
                ' SbsResult, not result.Type, tells whether the mapping completed.
                Dim cliEnd = CopyClienteFromGCRowToEntity(_RecLine, result)
                If cliEnd.Type <> EnumResultType.success Then
                    result.Type = EnumResultType.error
                    result.Erro = cliEnd.Erro
                    result.Message = "ClienteGet Erro:: " &
                                     "Cliente <" & Codigo & "> erro na leitura." & vbCrLf &
                                      cliEnd.Message
                End If

            Else
                ' Not found leaves Erro at its default; only Type and Message mark the case.
                result.Type = EnumResultType.error
                result.Message = "ClienteGet Erro:: " &
                                 "Cliente <" & Codigo & "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Erro = ex.HResult
            result.Message = "ClienteGet Erro:: " &
                             " Codigo=" & Codigo & vbCrLf &
                              ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            ' The error is logged here; the FIM entry below then serialises the same failed
            ' result.
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        ' DataClassToString writes the whole entity, so every mapped field appears in the FIM
        ' trace.
        gl_Log.WriteEntry("ClienteGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Devolve Lista com os clientes a partir de um cliente exclusive e num máximo de elementos retornados.
    ''' </summary>
    ''' <param name="DesdeExclusive">String: Codigo do Cliente de onde queremos que comece a leitura exclusivamente</param>
    ''' <param name="MaxElementos">Integer: Maximo de elelemntos a serem retornados</param>
    ''' <returns>List(Types(SbsCliente)): List com info dos Cliente, caso não existam retorna empty se erro .</returns>
    ''' <remarks>
    ''' Devolve Lista com os clientes a partir de um cliente exclusive e num máximo de elementos retornados.
    ''' </remarks>
    Public Function ClientesGet(DesdeExclusive As String,
                                     MaxElementos As Integer) As List(Of SbsCliente)
        ' The list is always non-Nothing. Failures show up as entries whose Type is error.
        Dim result As New List(Of SbsCliente)
        Dim iSearchString As String = String.Empty
        gl_Log.WriteEntry("ClientesGet INI " &
                          " DesdeExclusive=" & DesdeExclusive &
                          " MaxElementos=" & MaxElementos.ToString,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim tbl As DataTable
            ' Key paging: returns codes strictly greater than DesdeExclusive in the database's
            ' string ordering. Passing the last Codigo of one page fetches the next; an empty
            ' string starts from the beginning. Under string comparison, "10" sorts before "9".
            iSearchString = "C.CODIGO>'" & Replace(DesdeExclusive, "'", "''") & "'"
            tbl = SbsHlpDb.ClientesGenericQuery(iSearchString:=iSearchString, iMaxElem:=MaxElementos, iAttachAtributos:=SbsHlpDb.Atributos.WebAtributos)
            For Each _RecLine As DataRow In tbl.Rows
                Dim NewCli As New SbsCliente
                Dim cliEnd = CopyClienteFromGCRowToEntity(_RecLine, NewCli)
                ' A row that fails to map is still added, flagged as error, so the list length
                ' matches the rows read.
                If cliEnd.Type <> EnumResultType.success Then
                    NewCli.Type = EnumResultType.error
                    NewCli.Erro = cliEnd.Erro
                    NewCli.Message = "ClientesGet Erro:: " &
                                      "Erro na leitura." & vbCrLf &
                                      cliEnd.Message
                End If
                ' Added before moving on, so later rows are still processed after a mapping
                ' failure.
                result.Add(NewCli)
            Next

        Catch ex As Exception
            Dim NewCli As New SbsCliente
            NewCli.Type = EnumResultType.error
            NewCli.Erro = ex.HResult
            NewCli.Message = "ClientesGet Erro:: " &
                             " DesdeExclusive=" & DesdeExclusive &
                             " MaxElementos=" & MaxElementos.ToString & vbCrLf &
                              ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                NewCli.Message = NewCli.Message & vbCrLf & ex.InnerException.Message
            End If
            result.Add(NewCli)
            gl_Log.WriteEntry(NewCli.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClientesGet FIM " & " Numelem returned " & result.Count.ToString,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function


    ''' <summary>
    ''' Devolve o ultimo cliente alterado.
    ''' </summary>
    ''' <returns>Types(SbsCliente): Info of selected Cliente or empty if Error. To check the Result use the Result.Type member. If Type is 0 (success) no error occurs.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function ClientesUltimoAlteradoGet() As SbsCliente
        Dim result As SbsCliente = Nothing
        Dim iSearchString As String = String.Empty
        gl_Log.WriteEntry("ClientesUltimoAlteradoGet INI ",
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        result = New SbsCliente
        Try
            ' ClientesUltimoAlterado supplies the DBTS of the most recently changed customer. A
            ' second query then loads that customer with its web attributes.
            Dim tbl As DataTable = SbsHlpDb.ClientesUltimoAlterado()
            If tbl.Rows.Count > 0 Then
                Dim _RecLine As DataRow = tbl.Rows(0)
                ' DBTS is read as a byte array. NotNull's "" fallback does not convert to Byte(),
                ' so a null DBTS ends in the Catch.
                Dim byts() As Byte = SbsHlpDb.NotNull(_RecLine("DBTS"), "")
                Dim hexString As String = BitConverter.ToString(byts)
                ' Renders the bytes as a hexadecimal SQL literal: {0x00, 0x01, 0xAF} becomes
                ' "00-01-AF" from BitConverter, and then 0x0001AF.
                iSearchString = "C.DBTS = 0x" & hexString.Replace("-", "") & ""
                Dim tbl2 As DataTable
                tbl2 = SbsHlpDb.ClientesGenericQuery(iSearchString, "", 0, SbsHlpDb.Atributos.WebAtributos)
                If tbl2.Rows.Count > 0 Then
                    Dim _Rec2 As DataRow = tbl2.Rows(0)
                    Dim cliEnd = CopyClienteFromGCRowToEntity(_Rec2, result)
                    ' Type is set to success whatever the copy returned, while its Message and
                    ' Erro are carried over.
                    result.Type = EnumResultType.success
                    result.Message = cliEnd.Message
                    result.Erro = cliEnd.Erro
                Else
                    result.Type = EnumResultType.error
                    result.Message = "ClientesUltimoAlteradoGet Erro:: " &
                                     "Cliente não existe."
                End If
            Else
                ' An empty first query means no customer row has a DBTS to follow.
                result.Type = EnumResultType.error
                result.Message = "ClientesUltimoAlteradoGet Erro:: " &
                                 "Não existem clientes selecionaveis"
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Erro = ex.HResult
            result.Message = "ClientesUltimoAlteradoGet Erro:: " & ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClientesUltimoAlteradoGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Devolve Lista com os clientes alterados (MaxElementos) a partir de um desde alterado. Caso não exista devolve empty. 
    ''' </summary>
    ''' <param name="desde">String: Marca de tempo a partir do qual pretendems que devolva os Clientes alterados.  </param>
    ''' <param name="MaxElementos">Integer: Maximo de elelemntos a serem retornados</param>
    ''' <returns>List(Types(SbsCliente)): List com info dos Cliente, caso não existam retorna empty se erro.</returns>
    ''' <remarks>
    ''' Devolve Lista com os clientes alterados (MaxElementos) a partir de um desde alterado. Caso não exista devolve empty.
    ''' </remarks>
    Public Function ClientesAlteradosGet(MaxElementos As Integer,
                                                desde As Byte()) As List(Of SbsCliente)
        ' Returns customers changed after a DBTS value, in DBTS order, so callers can poll in
        ' batches.
        Dim result As New List(Of SbsCliente)
        Dim iSearchString As String = String.Empty
        Dim strDest As String = String.Empty
        ' desde must not be Nothing. BitConverter.ToString runs before the Try, so its exception
        ' reaches the caller instead of becoming an error entry.
        strDest = BitConverter.ToString(desde)
        ' Strictly greater than, so passing the DataUltAlteracao of the last customer received
        ' continues after it without repeating it.
        iSearchString = "C.DBTS > 0x" & strDest.Replace("-", "") & ""
        gl_Log.WriteEntry("ClientesAlteradosGet INI " &
                          " Desde=" & iSearchString &
                          " MaxElementos=" & MaxElementos.ToString,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim tbl As DataTable
            ' Ordered by DBTS, so the last entry of a batch holds the highest value and can serve
            ' as the next desde.
            tbl = SbsHlpDb.ClientesGenericQuery(iSearchString:=iSearchString, iOrderBy:="C.DBTS", iMaxElem:=MaxElementos,
                                                iAttachAtributos:=SbsHlpDb.Atributos.WebAtributos)
            For Each _RecLine As DataRow In tbl.Rows
                Dim NewCli As New SbsCliente
                Dim cliEnd = CopyClienteFromGCRowToEntity(_RecLine, NewCli)
                If cliEnd.Type <> EnumResultType.success Then
                    NewCli.Type = EnumResultType.error
                    NewCli.Erro = cliEnd.Erro
                    NewCli.Message = cliEnd.Message
                End If
                result.Add(NewCli)
                ' One debug trace per customer, giving its Message and Codigo.
                gl_Log.WriteEntry("ClientesAlteradosGet Item actual mensagem / codigo " & NewCli.Message & "/" & NewCli.Codigo, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
            Next

        Catch ex As Exception
            Dim NewCli As New SbsCliente
            NewCli.Type = EnumResultType.error
            NewCli.Erro = ex.HResult
            NewCli.Message = "ClientesAlteradosGet Erro:: " &
                             " Desde=" & iSearchString &
                             " MaxElementos=" & MaxElementos.ToString & vbCrLf &
                              ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                NewCli.Message = NewCli.Message & vbCrLf & ex.InnerException.Message
            End If
            ' The error entry follows any customers already added, so a partial batch is still
            ' returned.
            result.Add(NewCli)
            gl_Log.WriteEntry(NewCli.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClientesAlteradosGet FIM " & " Numelem returned " & result.Count.ToString,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)

        Return result
    End Function

    ''' <summary>
    ''' Looks a customer up by NCONTRIB. When several share the NIF, only the first row returned is
    ''' used.
    ''' </summary>
    Public Function ClientePorNifGet(Nif As String) As SbsCliente
        Dim result As SbsCliente = Nothing
        Dim iSearchString As String = String.Empty
        gl_Log.WriteEntry("ClientePorNifGet INI " &
                          " Nif=" & Nif,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        result = New SbsCliente
        Try
            Dim tbl As DataTable
            iSearchString = "C.[NCONTRIB]='" & Replace(Nif, "'", "''") & "'"
            tbl = SbsHlpDb.ClientesGenericQuery(iSearchString:=iSearchString, iMaxElem:=0, iAttachAtributos:=SbsHlpDb.Atributos.WebAtributos)
            If tbl.Rows.Count > 0 Then
                Dim _RecLine As DataRow = tbl.Rows(0)
                Dim cliEnd = CopyClienteFromGCRowToEntity(_RecLine, result)
                If cliEnd.Type <> EnumResultType.success Then
                    result.Type = EnumResultType.error
                    result.Erro = cliEnd.Erro
                    result.Message = "ClientePorNifGet Erro:: " &
                                     "Cliente <" & Nif & "> erro na leitura." & vbCrLf &
                                      cliEnd.Message
                End If

            Else
                ' Not found leaves Erro at its default; Type and Message carry the outcome.
                result.Type = EnumResultType.error
                result.Message = "ClientePorNifGet Erro:: " &
                                 "Cliente com o NIF <" & Nif & "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Erro = ex.HResult
            result.Message = "ClientePorNifGet Erro:: " &
                             " Nif=" & Nif & vbCrLf &
                              ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClientePorNifGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Exact match on TELEF, so the stored text must equal tel including any spaces or separators.
    ''' </summary>
    Public Function ClientePorTelefoneGet(tel As String) As SbsCliente
        Dim result As SbsCliente = Nothing
        Dim iSearchString As String = String.Empty
        gl_Log.WriteEntry("ClientePorTelefoneGet INI " &
                          " Telef=" & tel,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        result = New SbsCliente
        Try
            Dim tbl As DataTable
            iSearchString = "C.[TELEF]='" & Replace(tel, "'", "''") & "'"
            tbl = SbsHlpDb.ClientesGenericQuery(iSearchString:=iSearchString, iMaxElem:=0, iAttachAtributos:=SbsHlpDb.Atributos.WebAtributos)
            If tbl.Rows.Count > 0 Then
                Dim _RecLine As DataRow = tbl.Rows(0)
                Dim cliEnd = CopyClienteFromGCRowToEntity(_RecLine, result)
                If cliEnd.Type <> EnumResultType.success Then
                    result.Type = EnumResultType.error
                    result.Erro = cliEnd.Erro
                    result.Message = "ClientePorTelefoneGet Erro:: " &
                                     "Cliente <" & tel & "> erro na leitura." & vbCrLf &
                                      cliEnd.Message
                End If

            Else
                ' As with the other lookups, only the first matching row would have been used.
                result.Type = EnumResultType.error
                result.Message = "ClientePorTelefoneGet Erro:: " &
                                 "Cliente com o Telef. <" & tel & "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Erro = ex.HResult
            result.Message = "ClientePorTelefoneGet Erro:: " &
                             " Telef. =" & tel & vbCrLf &
                              ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClientePorTelefoneGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Looks a customer up by EMAIL; only the first matching row is used.
    ''' </summary>
    Public Function ClientePorEmailGet(email As String) As SbsCliente
        Dim result As SbsCliente = Nothing
        Dim iSearchString As String = String.Empty
        gl_Log.WriteEntry("ClientePorEmailGet INI " &
                          " Email=" & email,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        result = New SbsCliente
        Try
            Dim tbl As DataTable
            ' An empty email is refused before querying, so it never matches customers whose EMAIL
            ' is blank.
            If email <> "" Then

                iSearchString = "C.[EMAIL]='" & Replace(email, "'", "''") & "'"
                tbl = SbsHlpDb.ClientesGenericQuery(iSearchString:=iSearchString, iMaxElem:=0, iAttachAtributos:=SbsHlpDb.Atributos.WebAtributos)
                If tbl.Rows.Count > 0 Then
                    Dim _RecLine As DataRow = tbl.Rows(0)
                    Dim cliEnd = CopyClienteFromGCRowToEntity(_RecLine, result)
                    If cliEnd.Type <> EnumResultType.success Then
                        result.Type = EnumResultType.error
                        result.Erro = cliEnd.Erro
                        result.Message = "ClientePorEmailGet Erro:: " &
                                         "Cliente <" & email & "> erro na leitura." & vbCrLf &
                                          cliEnd.Message
                    End If

                Else
                    result.Type = EnumResultType.error
                    result.Message = "ClientePorEmailGet Erro:: " &
                                     "Cliente com o Email <" & email & "> não existe."
                End If
            Else
                ' Refusal of empty input leaves Erro at its default, like the not-found case.
                result.Type = EnumResultType.error
                result.Message = "ClientePorEmailGet Erro:: " &
                                 "Cliente com o Email <" & email & "> não válido para pesquisa."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Erro = ex.HResult
            result.Message = "ClientePorEmailGet Erro:: " &
                             " Email=" & email & vbCrLf &
                              ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClientePorEmailGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Resolves a customer from IntranetUsername and IntranetPassword; both must match the same
    ''' row.
    ''' </summary>
    Public Function ClientePorAutenticacaoGet(UserId As String,
                                               Password As String) As SbsCliente
        Dim result As SbsCliente = Nothing
        Dim iSearchString As String = String.Empty
        ' The password is written as *** in this entry and in the error message below.
        gl_Log.WriteEntry("ClientePorAutenticacaoGet INI " &
                          " UserId=" & UserId &
                          " Password=***",
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        result = New SbsCliente
        Try
            Dim tbl As DataTable
            ' An empty UserId is refused without a query; an empty Password is still searched for.
            If UserId = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClientePorAutenticacaoGet Erro:: UserId invalido."
            Else
                iSearchString = "C.[IntranetUsername]='" & Replace(UserId, "'", "''") & "' " &
                                "AND " &
                                "C.[IntranetPassword]='" & Replace(Password, "'", "''") & "'"
                tbl = SbsHlpDb.ClientesGenericQuery(iSearchString:=iSearchString, iMaxElem:=0, iAttachAtributos:=SbsHlpDb.Atributos.WebAtributos)
                If tbl.Rows.Count > 0 Then
                    Dim _RecLine As DataRow = tbl.Rows(0)
                    Dim cliEnd = CopyClienteFromGCRowToEntity(_RecLine, result)
                    If cliEnd.Type <> EnumResultType.success Then
                        result.Type = EnumResultType.error
                        result.Erro = cliEnd.Erro
                        result.Message = "ClientePorAutenticacaoGet Erro:: " &
                                         "Cliente com o UserId <" & UserId & "> erro na leitura." & vbCrLf &
                                          cliEnd.Message
                    End If

                Else
                    ' One message covers both a wrong user and a wrong password, so the result
                    ' does not tell which of the two failed to match.
                    result.Type = EnumResultType.error
                    result.Message = "ClientePorAutenticacaoGet Erro:: " &
                                     "UserId ou Password invalido."
                End If
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Erro = ex.HResult
            result.Message = "ClientePorAutenticacaoGet Erro:: " &
                             " UserId=" & UserId &
                             " Password=***" & vbCrLf &
                              ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClientePorAutenticacaoGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Type success, the default of a new SbsResult, means at least one customer has that
    ''' IntranetUsername. Error means none does, UserId is empty, or the query failed.
    ''' </summary>
    Public Function ClienteUserIdExiste(UserId As String) As SbsResult
        Dim result As New SbsResult
        Dim iSearchString As String = String.Empty
        gl_Log.WriteEntry("ClienteUserIdExiste INI " &
                          " UserId=" & UserId,
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim tbl As DataTable
            If UserId = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteUserIdExiste Erro:: UserId invalido."
            Else
                iSearchString = "C.[IntranetUsername]='" & Replace(UserId, "'", "''") & "' "
                tbl = SbsHlpDb.ClientesGenericQuery(iSearchString:=iSearchString, iMaxElem:=0, iAttachAtributos:=SbsHlpDb.Atributos.WebAtributos)
                ' The empty Then branch keeps the default success Type.
                If tbl.Rows.Count > 0 Then
                Else
                    result.Type = EnumResultType.error
                    result.Message = "ClienteUserIdExiste Erro:: UserId não existe."
                End If
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "ClienteUserIdExiste Erro:: " & ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClienteUserIdExiste FIM " & SbsHlpDb.DataClassToString(GetType(SbsResult), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Cria um Cliente Destinado a ser inserido.
    ''' </summary>
    ''' <returns>Types(SbsCliente): Info of selected Cliente or empty if Error. To check the Result use the Result.Type member. If Type is 0 (success) no error occurs.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function ClienteCreate() As SbsCliente
        ' Builds an unsaved customer from the configured DefaultCliente, with a new code and
        ' blanked identity fields. Nothing is written to the database here.
        Dim result As SbsCliente = Nothing
        Dim iSearchString As String = String.Empty
        gl_Log.WriteEntry("ClienteCreate INI ",
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        result = New SbsCliente
        Try
            Dim tbl As DataTable
            Dim defaultID = gl_Settings.DefaultCliente
            ' defaultID comes from settings and is placed into the filter as read.
            iSearchString = "C.[CODIGO]='" & defaultID & "' "
            tbl = SbsHlpDb.ClientesGenericQuery(iSearchString:=iSearchString, iMaxElem:=1, iAttachAtributos:=SbsHlpDb.Atributos.TodosAtributos)
            If tbl.Rows.Count > 0 Then
                Dim _RecLine As DataRow = tbl.Rows(0)
                Dim cliEnd = CopyClienteFromGCRowToEntity(_RecLine, result)
                If cliEnd.Type <> EnumResultType.success Then
                    result.Type = EnumResultType.error
                    result.Erro = cliEnd.Erro
                    result.Message = "ClienteCreate Erro:: " &
                                     "Cliente Padrão <" & defaultID & "> erro na leitura." & vbCrLf &
                                      cliEnd.Message
                Else
                    ' Assigns a new Codigo and, depending on mServiceClient, a Numero. On failure
                    ' it sets result.Type to error and fills Message; the blanking below still
                    ' runs, and that error is what gets returned.
                    ClienteBuildNewCodigo(result)

                    ' Only NIF, name, address, locality and postcode are cleared. Other fields
                    ' such as Email, Telefone, Vendedor and Plafond keep the template customer's
                    ' values.
                    result.NumeroContribuinte = ""
                    result.Nome = ""
                    result.Morada = ""
                    result.Localidade = ""
                    result.CodigoPostal = ""
                    ' For the first token, the SufixoCtb field follows the new code: code 60012
                    ' gives SufixoCtb 60012.
                    If mServiceClient = cServClientEldara Then
                        result.SufixoCtb = result.Codigo
                    End If
                End If
            Else
                result.Type = EnumResultType.error
                result.Message = "ClienteCreate Erro:: " &
                                 "Cliente Padrão <" & defaultID & "> não existe."
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Erro = ex.HResult
            result.Message = "ClienteCreate Erro:: " & ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClienteCreate FIM " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function


    ''' <summary>
    ''' Creates and saves a customer from individual fields. ClienteCreate supplies the template and
    ''' code, the arguments overwrite it, and SbsApi inserts it.
    ''' </summary>
    Public Function ClienteInsertEx(Nome As String,
                                    Morada As String,
                                    Localidade As String,
                                    CPostal As String,
                                    Telef As String,
                                    Nif As String,
                                    email As String) As SbsCliente
        Dim result As SbsCliente = Nothing
        Dim InvResult As SbsResult = Nothing
        gl_Log.WriteEntry("ClienteInsertEx INI ",
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        result = New SbsCliente

        ' For the first token an empty Nif is accepted, because the inner If has no body. Any
        ' other token, including none, requires Nif.
        Select Case mServiceClient
            Case cServClientEldara
                If Nif = "" Then
                End If
            Case Else
                If Nif = "" Then
                    result.Type = EnumResultType.error
                    result.Message = "ClienteInsertEx Erro:: " &
                                     "Nº de Contribuinte é obrigatório."
                End If
        End Select

        ' A new SbsCliente starts with Type success, so only the Nif check above can stop the
        ' insert at this point.
        If result.Type = EnumResultType.success Then
            Dim invInit As SbsResult = Nothing
            ' Created only after validation passes. The Finally below releases its object and
            ' calls Terminar on every path out of the Try.
            Dim sbsapi As New SbsApi(gl_Settings.ApiPercursoLog, gl_Settings.AppVersao)
            Dim oApi As Object = Nothing
            Try
                'se não existir cliente default no BD de dados rebenta e temos de arranjar um registo com ID trivial |x|
                '*************************************************************
                '*************************************************************
                'fabrica do cliente
                result = ClienteCreate()
                If result.Type = EnumResultType.success Then
                    result.Nome = Nome
                    result.Morada = Morada

                    result.Localidade = Localidade
                    result.CodigoPostal = CPostal
                    result.Telefone = Telef
                    result.NumeroContribuinte = Nif
                    result.Email = email
                End If
                gl_Log.WriteEntry("ClienteInsertEx 1 " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                                  SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
                '*************************************************************
                '*************************************************************
                'Conversão
                If result.Type = EnumResultType.success Then
                    ' Opens the API session with the configured paths, company and both credential
                    ' pairs.
                    invInit = sbsapi.Inicializar(gl_Settings.ApiPercursoWin, gl_Settings.ApiPercursoLog, gl_Settings.ApiEmpresa, gl_Settings.ApiUser, gl_Settings.ApiPassWord, gl_Settings.ApiUserAlt, gl_Settings.ApiPassWordAlt)
                    If invInit.Type <> EnumResultType.success Then
                        result.Type = invInit.Type
                        result.Message = invInit.Message
                        result.Erro = invInit.Erro
                    Else
                        ' Reads the default customer as the API object that receives the copied
                        ' fields. Any field CopyClienteFromEntityToApi does not set keeps that
                        ' customer's value.
                        oApi = sbsapi.ClienteLer(gl_Settings.DefaultCliente)
                    End If
                    ' Estado reports the session state after Inicializar and ClienteLer; a failure
                    ' there is copied into result.
                    If sbsapi.Estado().Type = EnumResultType.success Then
                        InvResult = CopyClienteFromEntityToApi(result, oApi)
                    Else
                        InvResult = sbsapi.Estado()
                        result.Type = InvResult.Type
                        result.Message = InvResult.Message
                        result.Erro = InvResult.Erro
                    End If
                End If
                '*************************************************************
                '*************************************************************
                'inserção
                If result.Type = EnumResultType.success Then
                    ' oApi is late-bound, so Numero is set at run time. This replaces the Numero
                    ' copied from the entity, so ClienteInserir always receives 0, while the new
                    ' Codigo is kept.
                    oApi.Numero = 0
                    ' result takes the insert's Type, Message and Erro but keeps the entity fields
                    ' from ClienteCreate, so a caller can read the Codigo that was sent.
                    InvResult = sbsapi.ClienteInserir(oApi)
                    result.Type = InvResult.Type
                    result.Message = InvResult.Message
                    result.Erro = InvResult.Erro
                End If
            Catch ex As Exception
                result.Type = EnumResultType.error
                result.Erro = ex.HResult
                result.Message = "ClienteInsertEx Erro:: " &
                                 "Nif " & Nif & vbCrLf &
                                 ex.Message
                If IsNothing(ex.InnerException) Then
                Else
                    result.Message = result.Message & vbCrLf & ex.InnerException.Message
                End If
                gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
            Finally
                ' Runs on success, failure and exception alike. oApi is still Nothing if the
                ' session never reached ClienteLer.
                sbsapi.GenericReleaseApiObject(oApi)
                sbsapi.Terminar()
            End Try
        End If
        gl_Log.WriteEntry("ClienteInsertEx FIM " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Updates an existing customer. ClienteGet loads it, the arguments overwrite the same fields
    ''' ClienteInsertEx sets, and SbsApi alters the record read by Codigo.
    ''' </summary>
    Public Function ClienteUpdateEx(Codigo As String,
                                     Nome As String,
                                     Morada As String,
                                     Localidade As String,
                                     CPostal As String,
                                     Telef As String,
                                     Nif As String,
                                     email As String) As SbsResult
        Dim result As SbsResult = Nothing
        Dim cliGet As SbsCliente = Nothing
        Dim InvResult As SbsResult = Nothing
        Dim sbsapi As New SbsApi(gl_Settings.ApiPercursoLog, gl_Settings.AppVersao)
        Dim oApi As Object = Nothing
        gl_Log.WriteEntry("ClienteUpdateEx INI ",
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        ' An SbsCliente held as SbsResult, so it can later be replaced by cliGet or by an API
        ' result.
        result = New SbsCliente
        Try
            ' Both checks run. When Codigo and Nif are both empty, the Nif message is the one
            ' returned.
            If Codigo = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteUpdateEx Erro:: Código de cliente é obrigatório."
            End If

            If Nif = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteUpdateEx Erro:: " &
                                 "Nº de Contribuinte é obrigatório."
            End If
            If result.Type = EnumResultType.success Then
                ' If the lookup fails, ClienteGet's result, including its not-found message,
                ' becomes this method's result.
                cliGet = ClienteGet(Codigo)
                If cliGet.Type = EnumResultType.success Then
                    cliGet.Nome = Nome
                    cliGet.Morada = Morada

                    cliGet.Localidade = Localidade
                    cliGet.CodigoPostal = CPostal
                    cliGet.Telefone = Telef
                    cliGet.NumeroContribuinte = Nif
                    cliGet.Email = email
                Else
                    result = cliGet
                End If
                gl_Log.WriteEntry("ClienteUpdateEx 1 " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                                  SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
                '*************************************************************
                '*************************************************************
                'Conversão
                InvResult = sbsapi.Inicializar(gl_Settings.ApiPercursoWin, gl_Settings.ApiPercursoLog, gl_Settings.ApiEmpresa, gl_Settings.ApiUser, gl_Settings.ApiPassWord, gl_Settings.ApiUserAlt, gl_Settings.ApiPassWordAlt)

                If InvResult.Type <> EnumResultType.success Then
                    result.Type = InvResult.Type
                    result.Erro = InvResult.Erro
                    result.Message = InvResult.Message
                Else
                    ' The API object is read by the customer's own code, so fields the copy does
                    ' not set keep their stored values.
                    oApi = sbsapi.ClienteLer(Codigo)
                End If
                ' The copy happens only when both the lookup and the session succeeded. result is
                ' then replaced by the copy's outcome, which gates ClienteAlterar below.
                If result.Type = EnumResultType.success AndAlso sbsapi.Estado().Type = EnumResultType.success Then
                    result = CopyClienteFromEntityToApi(cliGet, oApi)
                End If
            End If
            '*************************************************************
            '*************************************************************
            'Alteração
            If result.Type = EnumResultType.success Then
                ' result becomes whatever ClienteAlterar returns.
                result = sbsapi.ClienteAlterar(oApi)
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "ClienteUpdateEx Erro:: " &
                             "Codigo " & Codigo & vbCrLf &
                             ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally
            ' Runs on every path, including the early validation failures where no session was
            ' opened.
            sbsapi.GenericReleaseApiObject(oApi)
            sbsapi.Terminar()
        End Try
        gl_Log.WriteEntry("ClienteUpdateEx FIM " & SbsHlpDb.DataClassToString(GetType(SbsResult), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Sets a customer's intranet credentials directly through SbsHlpDb.ClientesAutenticacaoUpdate,
    ''' without an SbsApi session, after confirming the code exists.
    ''' </summary>
    Public Function ClienteAutenticacaoUpdate(Codigo As String,
                                               UserId As String,
                                               Password As String) As SbsResult
        Dim result As SbsResult = Nothing
        Dim cliGet As SbsCliente = Nothing

        gl_Log.WriteEntry("ClienteAutenticacaoUpdate INI ",
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        result = New SbsCliente
        Try
            ' Each check overwrites Message. With several empty arguments, the last one checked,
            ' Password, is reported.
            If Codigo = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteAutenticacaoUpdate Erro:: Código de cliente é obrigatório."
            End If

            If UserId = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteAutenticacaoUpdate Erro:: User Id é obrigatório."
            End If
            If Password = "" Then
                result.Type = EnumResultType.error
                result.Message = "ClienteAutenticacaoUpdate Erro:: Password é obrigatória."
            End If
            If result.Type = EnumResultType.success Then
                ' ClienteGet confirms the customer exists, and its Codigo, rather than the
                ' argument, is used for the write.
                cliGet = ClienteGet(Codigo)
                If cliGet.Type = EnumResultType.success Then
                    cliGet.UserId = UserId
                    cliGet.PassWord = Password
                    ' A database exception from this call lands in the Catch; otherwise result
                    ' keeps its default success.
                    SbsHlpDb.ClientesAutenticacaoUpdate(cliGet.Codigo, cliGet.UserId, cliGet.PassWord)
                Else
                    result = cliGet
                End If
            End If
            gl_Log.WriteEntry("ClienteAutenticacaoUpdate 1 " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                              SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Message = "ClienteAutenticacaoUpdate Erro:: " & ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try
        gl_Log.WriteEntry("ClienteAutenticacaoUpdate FIM " & SbsHlpDb.DataClassToString(GetType(SbsCliente), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Inserts a caller-built SbsCliente through SbsApi. The default customer read by ClienteLer is
    ''' the object that receives its fields.
    ''' </summary>
    Public Function ClienteInsert(Cliente As SbsCliente) As SbsResult
        Dim result As New SbsResult
        Dim InvResult As SbsResult = Nothing
        Dim sbsapi As New SbsApi(gl_Settings.ApiPercursoLog, gl_Settings.AppVersao)
        Dim oApi As Object = Nothing
        gl_Log.WriteEntry("ClienteInsert INI " & SbsHlpDb.DataClassToString(GetType(SbsCliente), Cliente),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        ' A Nothing argument is refused before any session opens, so neither
        ' GenericReleaseApiObject nor Terminar runs in that case.
        If IsNothing(Cliente) Then
            result.Type = EnumResultType.error
            result.Message = "ClienteInsert Erro:: Parametro cliente inválido. Está nulo."
        Else
            Try
                '*************************************************************
                '*************************************************************
                'Conversão
                InvResult = sbsapi.Inicializar(gl_Settings.ApiPercursoWin, gl_Settings.ApiPercursoLog, gl_Settings.ApiEmpresa, gl_Settings.ApiUser, gl_Settings.ApiPassWord, gl_Settings.ApiUserAlt, gl_Settings.ApiPassWordAlt)
                If InvResult.Type <> EnumResultType.success Then
                    result.Type = InvResult.Type
                    result.Erro = InvResult.Erro
                    result.Message = InvResult.Message
                End If
                ' The default customer's API object is the template; fields the copy does not set
                ' keep that customer's values.
                oApi = sbsapi.ClienteLer(gl_Settings.DefaultCliente)
                If sbsapi.Estado().Type = EnumResultType.success Then
                    ' result is replaced by the copy's outcome, which then decides whether the
                    ' insert runs.
                    result = CopyClienteFromEntityToApi(Cliente, oApi)
                Else
                    result.Type = sbsapi.Estado().Type
                    result.Message = sbsapi.Estado().Message
                    result.Erro = sbsapi.Estado().Erro
                End If
                '*************************************************************
                '*************************************************************
                'inserção
                If result.Type = EnumResultType.success Then
                    ' As in ClienteInsertEx, the Numero sent is always 0, replacing the copied
                    ' value.
                    oApi.Numero = 0
                    result = sbsapi.ClienteInserir(oApi)
                End If
            Catch ex As Exception
                result.Type = EnumResultType.error
                result.Erro = ex.HResult
                result.Message = "ClienteInsert Erro:: " & SbsHlpDb.DataClassToString(GetType(SbsCliente), Cliente) & vbCrLf & ex.Message
                If IsNothing(ex.InnerException) Then
                Else
                    result.Message = result.Message & vbCrLf & ex.InnerException.Message
                End If
                gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
            Finally
                sbsapi.GenericReleaseApiObject(oApi)
                sbsapi.Terminar()
            End Try

        End If
        ' The FIM trace shows only the SbsResult fields, not the customer that was sent.
        gl_Log.WriteEntry("ClienteInsert FIM " & SbsHlpDb.DataClassToString(GetType(SbsResult), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

    ''' <summary>
    ''' Saves a caller-supplied SbsCliente over the stored customer that has the same Codigo,
    ''' through SbsApi.
    ''' </summary>
    Public Function ClienteUpdate(Cliente As SbsCliente) As SbsResult
        Dim result As New SbsResult
        Dim InvResult As SbsResult = Nothing
        Dim sbsapi As New SbsApi(gl_Settings.ApiPercursoLog, gl_Settings.AppVersao)
        Dim oApi As Object = Nothing
        gl_Log.WriteEntry("ClienteUpdate INI " & SbsHlpDb.DataClassToString(GetType(SbsCliente), Cliente),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Try
            If IsNothing(Cliente) Then
                result.Type = EnumResultType.error
                result.Message = "ClienteUpdate Erro:: Parametro cliente inválido. Está nulo."
            End If
            ' Estado is checked on the fresh SbsApi before Inicializar; initialisation and
            ' ClienteLer happen only when it reports success.
            If sbsapi.Estado().Type = EnumResultType.success Then
                '*************************************************************
                '*************************************************************
                'Conversão
                InvResult = sbsapi.Inicializar(gl_Settings.ApiPercursoWin, gl_Settings.ApiPercursoLog, gl_Settings.ApiEmpresa, gl_Settings.ApiUser, gl_Settings.ApiPassWord, gl_Settings.ApiUserAlt, gl_Settings.ApiPassWordAlt)
                If InvResult.Type <> EnumResultType.success Then
                    result.Type = InvResult.Type
                    result.Message = InvResult.Message
                    result.Erro = InvResult.Erro
                Else
                    ' Reads the stored customer by the entity's Codigo, so fields the copy does
                    ' not set keep their stored values.
                    oApi = sbsapi.ClienteLer(Cliente.Codigo)
                End If
            End If
            If sbsapi.Estado().Type = EnumResultType.success Then
                ' Every mapped field is overwritten with the entity's value, blanks included.
                result = CopyClienteFromEntityToApi(Cliente, oApi)
            End If
            '*************************************************************
            '*************************************************************
            'Alteração
            If result.Type = EnumResultType.success Then
                result = sbsapi.ClienteAlterar(oApi)
            End If
        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Erro = ex.HResult
            result.Message = "ClienteUpdate Erro:: " & SbsHlpDb.DataClassToString(GetType(SbsCliente), Cliente) & vbCrLf & ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally
            ' Releases the API object and ends the session on every path, as in the other write
            ' methods.
            sbsapi.GenericReleaseApiObject(oApi)
            sbsapi.Terminar()
        End Try
        gl_Log.WriteEntry("ClienteUpdate FIM " & SbsHlpDb.DataClassToString(GetType(SbsResult), result),
                          SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipo = WsSettings.EnumTipoLog.EmDebug)
        Return result
    End Function

#End Region

#Region "Cliente Privados"
    ''' <summary>
    ''' Assigns cli.Codigo, and cli.Numero for every token but the first, from the highest number
    ''' already used. It only reads the current maximum; nothing is reserved.
    ''' </summary>
    Private Sub ClienteBuildNewCodigo(cli As SbsCliente)
        Try
            Dim ultUsado As Long = 0
            Select Case mServiceClient
                Case cServClientEldara
                    ' First token: codes come from the 60000–69999 range. A missing row or an
                    ' ULTUSADO of 0 starts at 60000; otherwise the last used plus one, so 60011
                    ' gives 60012.
                    Dim tbl As DataTable = SbsHlpDb.ClientesUltimoNumeroUsadoEmIntervalo("60000", "69999")
                    If tbl.Rows.Count > 0 Then
                        Dim _RecLine As DataRow = tbl.Rows(0)
                        ultUsado = SbsHlpDb.NotNull(_RecLine("ULTUSADO"), 0)
                        ultUsado = IIf(ultUsado = 0, 60000, ultUsado + 1)
                    Else
                        ultUsado = 60000
                    End If
                    ' Right keeps as many characters as the number itself has, so the zero prefix
                    ' never survives: 60012 becomes "0000060012" and then "60012". This branch
                    ' leaves cli.Numero at the template's value.
                    Dim NumeroFinal = "00000" & ultUsado.ToString.Trim
                    NumeroFinal = Right(NumeroFinal, ultUsado.ToString.Trim.Length)
                    cli.Codigo = NumeroFinal
                Case cServClientNorledexNew
                    Dim tbl As DataTable = SbsHlpDb.ClientesUltimoNumeroUsado()
                    If tbl.Rows.Count > 0 Then

                        Dim _RecLine As DataRow = tbl.Rows(0)
                        ' Numero is the last used plus one, or 1 when no row comes back.
                        ultUsado = SbsHlpDb.NotNull(_RecLine("ULTUSADO"), 0) + 1
                    Else
                        ultUsado = 1
                    End If
                    Dim NumeroFinal = String.Empty
                    ' The code comes from the last code returned by a query given DefaultCliente.
                    ' Codigo and Numero therefore advance from separate sources.
                    Dim tbl1 As DataTable = SbsHlpDb.ClientesUltimoCodigoUsadoGriloWeb(gl_Settings.DefaultCliente)
                    If tbl1.Rows.Count > 0 Then
                        Dim _RecLine As DataRow = tbl1.Rows(0)
                        NumeroFinal = SbsHlpDb.NotNull(_RecLine("ULTCODIGO"), "")
                        ' Drops the first character and parses the rest. Text that does not parse
                        ' counts as 0, so an empty or malformed code gives W0001.
                        NumeroFinal = Mid(NumeroFinal, 2)
                        Dim vVal As Integer = 0
                        Integer.TryParse(NumeroFinal, vVal)
                        vVal = vVal + 1
                        ' Four-digit field: W0041 gives 42, then W0042. W9999 gives 10000, and
                        ' Right keeps the last four digits, giving W0000.
                        NumeroFinal = "W" & Right("0000" & vVal.ToString.Trim, 4)
                    Else
                        NumeroFinal = "W0001"
                    End If

                    cli.Codigo = NumeroFinal
                    cli.Numero = ultUsado

                Case Else
                    Dim tbl As DataTable = SbsHlpDb.ClientesUltimoNumeroUsado()
                    If tbl.Rows.Count > 0 Then

                        Dim _RecLine As DataRow = tbl.Rows(0)
                        ultUsado = SbsHlpDb.NotNull(_RecLine("ULTUSADO"), 0) + 1
                    Else
                        ultUsado = 1
                    End If
                    ' Same pattern as the first branch: the padding is cut back to the number's
                    ' own length, so 123 yields "123". Codigo and Numero end up holding the same
                    ' value.
                    Dim NumeroFinal = "0000000000" & ultUsado.ToString.Trim
                    NumeroFinal = Right(NumeroFinal, ultUsado.ToString.Trim.Length)
                    cli.Codigo = NumeroFinal
                    cli.Numero = ultUsado
            End Select

        Catch ex As Exception
            ' This Sub has no return value, so errors are recorded on cli itself; ClienteCreate
            ' returns that state to its caller.
            cli.Type = EnumResultType.error
            cli.Erro = ex.HResult
            cli.Message = "ClienteBuildNewCodigo Erro:: " & SbsHlpDb.DataClassToString(GetType(SbsCliente), cli) & vbCrLf & ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                cli.Message = cli.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(cli.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Maps one customer row onto Cli in place. Because Cli is a reference type, the caller's
    ''' object keeps every assignment made before any failure.
    ''' </summary>
    Private Function CopyClienteFromGCRowToEntity(ByVal row As DataRow,
                                                  ByVal Cli As SbsCliente) As SbsResult
        Dim result As New SbsResult
        Try
            ' CODIGO and NUMERO fall back to 0 when null; the text columns below fall back to an
            ' empty string.
            Cli.Codigo = SbsHlpDb.NotNull(row("CODIGO"), 0)
            Cli.Numero = SbsHlpDb.NotNull(row("NUMERO"), 0)


            Cli.CodigoPostal = SbsHlpDb.NotNull(row("CDPOSTAL"), "")
            Cli.DescontoCabecalho = SbsHlpDb.NotNull(row("DESCCAB"), 0)
            ' DataUltAlteracao takes the raw binary DBTS, the same value ClientesAlteradosGet and
            ' ClientesUltimoAlteradoGet filter on.
            Cli.DataUltAlteracao = SbsHlpDb.NotNull(row("DBTS"), "")
            Cli.Email = SbsHlpDb.NotNull(row("EMAIL"), "")
            ' Erro and Message are reset, so an object reused after an earlier failure starts
            ' clean.
            Cli.Erro = 0
            Cli.Fax = SbsHlpDb.NotNull(row("FAX"), "")
            Cli.Grupo = SbsHlpDb.NotNull(row("GRUPO"), "")
            ' INACTIVO is compared with True and mapped to a plain Boolean.
            Cli.Inactivo = IIf(row("INACTIVO") = True, True, False)
            Cli.LinhaPrecos = SbsHlpDb.NotNull(row("TPPRECO"), 0)
            Cli.Localidade = SbsHlpDb.NotNull(row("LOCAL"), "")
            Cli.Message = ""
            Cli.Morada = SbsHlpDb.NotNull(row("MORADA"), "")
            Cli.Nome = SbsHlpDb.NotNull(row("NOME"), "")
            Cli.NumeroContribuinte = SbsHlpDb.NotNull(row("NCONTRIB"), "")
            Cli.Observacoes = SbsHlpDb.NotNull(row("OBSERV"), "")
            Cli.ObservacoesComplementares = SbsHlpDb.NotNull(row("OBS2"), "")
            Cli.Pais = SbsHlpDb.NotNull(row("PAIS"), "")
            Cli.PaisDescr = SbsHlpDb.NotNull(row("PAISDESCR"), "")
            Cli.PassWord = SbsHlpDb.NotNull(row("PASSWORD"), "")
            Cli.Plafond = SbsHlpDb.NotNull(row("PLAFOND"), 0)
            Cli.RegraVencimento = SbsHlpDb.NotNull(row("REGVCT"), "")
            Cli.Sitio = SbsHlpDb.NotNull(row("SITIO"), "")
            Cli.SufixoCtb = SbsHlpDb.NotNull(row("SUFCT"), "")
            Cli.Telefone = SbsHlpDb.NotNull(row("TELEF"), "")
            Cli.TeleMovel = SbsHlpDb.NotNull(row("TELEX"), "")
            ' Type becomes success before the last four columns are read. If one of those fails,
            ' Cli says success while the returned result says error, so callers check the returned
            ' SbsResult.
            Cli.Type = EnumResultType.success
            Cli.UserId = SbsHlpDb.NotNull(row("USERID"), "")
            Cli.Vendedor = SbsHlpDb.NotNull(row("VENDEDOR"), "")
            Cli.VendedorDescr = SbsHlpDb.NotNull(row("VENDEDORDESCR"), "")
            Cli.ZonaGeografica = SbsHlpDb.NotNull(row("ZONAGEO"), "")
            Cli.ZonaGeograficaDescr = SbsHlpDb.NotNull(row("ZONAGEOGRAFICADESCR"), "")

        Catch ex As Exception
            ' A missing column or failed conversion stops the copy at that column; later fields
            ' keep their previous values.
            result.Type = EnumResultType.error
            result.Erro = ex.HResult
            result.Message = "CopyClienteFromGCRowToEntity Erro:: " & ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Copies entity fields onto the late-bound API object. Member names are resolved at run time,
    ''' so a name the object lacks throws MissingMemberException, which the Catch turns into an
    ''' error result.
    ''' </summary>
    Private Function CopyClienteFromEntityToApi(ByVal cli As SbsCliente,
                                                ByVal cApi As Object) As SbsResult
        Dim result As New SbsResult
        Try
            ' Codigo and Numero are both copied; the insert paths then overwrite Numero with 0.
            cApi.Codigo = cli.Codigo
            cApi.Numero = cli.Numero
            cApi.CDPOST = cli.CodigoPostal
            cApi.DESCCA = cli.DescontoCabecalho
            cApi.Email = cli.Email
            cApi.Fax = cli.Fax
            cApi.GrupoDeEmpresa = cli.Grupo
            ' Inactivo is written as -1 for True and 0 for False, VB's numeric form of True.
            cApi.INACTI = IIf(cli.Inactivo = True, -1, 0)
            cApi.TPPREC = cli.LinhaPrecos
            cApi.LOCAL_ = cli.Localidade
            cApi.Morada = cli.Morada

            cApi.NCONTR = cli.NumeroContribuinte
            cApi.Nome = cli.Nome
            cApi.OBSERV = cli.Observacoes
            cApi.ObservacoesExtra = cli.ObservacoesComplementares
            cApi.Pais = cli.Pais
            cApi.PLAFON = cli.Plafond
            cApi.REGVCT = cli.RegraVencimento
            cApi.SitioDaEmpresa = cli.Sitio
            cApi.TELEF = cli.Telefone
            cApi.TELEX = cli.TeleMovel
            cApi.VENDED = cli.Vendedor
            cApi.ZONAGE = cli.ZonaGeografica
            ' PaisDescr, VendedorDescr, ZonaGeograficaDescr, DataUltAlteracao and the
            ' UserId/PassWord pair are not copied. Credentials are written only through
            ' ClienteAutenticacaoUpdate.
            cApi.SUFCT = cli.SufixoCtb


        Catch ex As Exception
            result.Type = EnumResultType.error
            result.Erro = ex.HResult
            result.Message = "CopyClienteFromEntityToApi Erro:: " & ex.Message
            If IsNothing(ex.InnerException) Then
            Else
                result.Message = result.Message & vbCrLf & ex.InnerException.Message
            End If
            gl_Log.WriteEntry(result.Message, SbsLogger.LogEntryType.EntryError, True)
        Finally
        End Try
        Return result
    End Function

#End Region

End Class
