Imports System.Text

Imports System.Runtime.CompilerServices

Imports velvovoKernel2022S


Imports lorreTia


''' <summary>
''' Read-only service over articles, descriptors, components, families and additional taxes. Each
''' public method builds a SQL filter string, calls a SbsHlpDb query helper, and copies each
''' returned DataRow into an entity. Failures are not thrown: they come back as an entity whose Type
''' is error, with Message and usually Erro set. The one exception is ArtigoPvpParaClienteGet, which
''' rethrows. Callers of the list methods must therefore check Type on every element, not just on
''' the list.
''' </summary>
Public Class SbsArtigos
    Implements IDisposable

    ''' <summary>
    ''' Compared with mServiceClient in each article, descriptor and component query. When the two
    ''' are equal, the ...Velvano helper is used and gl_Settings.DocEncArmazem is passed as the last
    ''' argument. Otherwise the generic helper gets SbsHlpDb.Atributos.WebAtributos. Family and tax
    ''' queries never branch on it.
    ''' </summary>
    Private cServClientEldara As String = "{DB462E36-06B3-4AC3-BE81-253D435B1E03}"
    ''' <summary>
    ''' Set only by the token constructor. After the parameterless constructor it stays Nothing,
    ''' which never matches cServClientEldara in the Select Case, so every query takes the Case Else
    ''' path.
    ''' </summary>
    Private mServiceClient As String
    Private disposed As Boolean = False

    Private gl_Settings As WsSettings = Nothing     'classe que contem os settings definidos no web.config
    Private gl_Log As SbsLogger = Nothing           'classe de logging

    ''' <summary>
    ''' Reads the settings and copies the five database values onto SbsHlpDb itself. Because those
    ''' members are reached through the type name rather than an instance, each new SbsArtigos
    ''' overwrites them for all code in the process that reads them. After that, the logger is built
    ''' from SbsHlpDb.DbSysBuildConnectionString.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        gl_Settings = New WsSettings
        ' These assignments come before DbSysBuildConnectionString is called for the logger. Any
        ' new connection setting has to be added above that call as well, or the logger is built
        ' before the setting is in place.
        SbsHlpDb.mDbVersao = gl_Settings.DBModo
        SbsHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        SbsHlpDb.mDbPassword = gl_Settings.DBPassword
        SbsHlpDb.mDbServer = gl_Settings.DBServer
        SbsHlpDb.mDbUserId = gl_Settings.DBUser
        gl_Log = New SbsLogger(SbsHlpDb.DbSysBuildConnectionString, gl_Settings.ApiEmpresa, "System")
    End Sub

    ''' <summary>
    ''' Same setup as the parameterless constructor, except that the token is stored first. The
    ''' token only chooses between the Velvano and generic query helpers. It is kept for the
    ''' lifetime of the instance and cannot be changed afterwards.
    ''' </summary>
    Public Sub New(tokenclient As String)
        MyBase.New()
        mServiceClient = tokenclient

        gl_Settings = New WsSettings
        SbsHlpDb.mDbVersao = gl_Settings.DBModo
        SbsHlpDb.mDbDataBase = gl_Settings.DBBaseDados
        SbsHlpDb.mDbPassword = gl_Settings.DBPassword
        SbsHlpDb.mDbServer = gl_Settings.DBServer
        SbsHlpDb.mDbUserId = gl_Settings.DBUser
        gl_Log = New SbsLogger(SbsHlpDb.DbSysBuildConnectionString, gl_Settings.ApiEmpresa, "System")
    End Sub

    '
    'IDisposable
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If (disposing) Then
                ' Add code here to release the managed resource.

            End If
            ' Add code here to release the unmanaged resource.
            ' Unmanaged resources are released when the process unloads.
            ' Remember to call the Dispose( Boolean ) method 
            ' of the parent class.
        End If
        Me.disposed = True
    End Sub


    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#Region "Descritores"

    ''' <summary>
    ''' Retorna a lista de artigos descritores o Web
    ''' </summary>
    ''' <param name="DesdeExclusive">Codigo a partir do qual os clientes serão retornados (não inclui este codigo. Deixar em branco para selecionar a partir do primeiro </param>
    ''' <param name="MaxElementos">Numero de elementos a ler deste o elemento indicado acima</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DescritoresGet(ByVal DesdeExclusive As String, ByVal MaxElementos As Integer) As List(Of SbsArtigo)
        ' One SbsArtigo is added per returned row. If a row fails to copy, its item stays in the
        ' list at its position, marked as an error. If the query or loop throws, the loop stops:
        ' items already added are kept and one extra error item is appended last. A single call
        ' can therefore return a mix of good and error items.
        Dim Result As New List(Of SbsArtigo)
        Dim lBusca As String = String.Empty

        Dim dtArt As DataTable = Nothing

        ' CLng of a Boolean in Visual Basic gives -1 for True and 0 for False. So this third
        ' argument is -1 when article logging is set to EmDebug and 0 otherwise. The error and end
        ' entries pass the literal 1 instead.
        gl_Log.WriteEntryEx("DescritoresGet INI  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, CLng(gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug), True)
        gl_Log.WriteEntry("DescritoresGet INI  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try
            ' The strict greater-than excludes the code passed in, so the last code of one batch
            ' can be passed back to continue after it. An empty DesdeExclusive admits every
            ' non-empty code. For example, "A100" gives A.CODIGO>'A100'. The other conditions keep
            ' rows with non-zero ARTOUDES, empty TAXA and WEB equal to -1.
            lBusca = "A.CODIGO>'" & SqlTexto(DesdeExclusive) & "' AND A.ARTOUDES <> 0 AND A.TAXA='' AND WEB = -1 "      '' escolher apenas descritores
            ' mServiceClient picks the helper here. The Velvano helper gets the warehouse setting
            ' as its last argument, and the generic helper gets WebAtributos. Both receive the
            ' same filter, no explicit order and MaxElementos, so both column sets must include
            ' every field read by CopyArtigoFromGCRowToEntity.
            Select Case mServiceClient
                Case cServClientEldara
                    dtArt = SbsHlpDb.ArtigosGenericQueryVelvano(lBusca, "", MaxElementos, gl_Settings.DocEncArmazem)
                Case Else
                    dtArt = SbsHlpDb.ArtigosGenericQuery(lBusca, "", MaxElementos, SbsHlpDb.Atributos.WebAtributos)
            End Select
            For Each Row As DataRow In dtArt.Rows
                Dim mArt As New SbsArtigo
                ' The copy can fail after it has already set Type to success on the entity. For
                ' that reason this branch overwrites Type from the returned result and prefixes
                ' the message, so a partly filled item is never passed on as successful.
                Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(Row, mArt)
                If mRes.Type <> EnumResultType.success Then
                    mArt.Type = EnumResultType.error
                    mArt.Erro = mRes.Erro
                    mArt.Message = "DescritoresGet Erro:: Erro na leitura." & vbCrLf & mRes.Message
                End If

                Result.Add(mArt)
            Next
        Catch ex As Exception
            ' When the query fails, the caller gets this single error item instead of an
            ' exception. The message repeats both parameters and the inner exception text. The
            ' error is logged twice, through WriteEntryEx and through WriteEntry.
            Dim mArt As New SbsArtigo
            mArt.Type = EnumResultType.error
            mArt.Message = "DescritoresGet Erro::  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString & vbCrLf & ex.Message
            mArt.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntryEx(mArt.Message, SbsLogger.LogEntryType.EntryError, 1, True)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        ' Count includes any error items, so the logged count is the length of the list and not
        ' the number of good articles.
        gl_Log.WriteEntryEx("DescritoresGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, 1, True)
        gl_Log.WriteEntry("DescritoresGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Devolve o descritor alterado mais recentemente
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DescritoresUltimoAlteradoGet() As SbsArtigo
        Dim Result As SbsArtigo = Nothing
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntry("DescritoresUltimoAlteradoGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        ' Result is created before the Try. Every path, including the Catch, therefore returns a
        ' non-Nothing SbsArtigo whose Type and Message explain the outcome.
        Result = New SbsArtigo
        Try
            ' Works in two steps. DescritoresUltimoAlterado supplies the DBTS value of the most
            ' recent change. That value is then used to reload the full article by equality on
            ' A.DBTS, through the same helpers as the other descriptor reads, so the result
            ' carries the complete column set.
            Dim dtUltAlt As DataTable = SbsHlpDb.DescritoresUltimoAlterado
            If dtUltAlt.Rows.Count > 0 Then
                Dim lRow As DataRow
                lRow = dtUltAlt.Rows(0)
                Dim lDbTs As Byte() = SbsHlpDb.NotNull(lRow("DBTS"), "")
                ' BitConverter.ToString writes each byte as two hex digits separated by dashes.
                ' Removing the dashes and prefixing 0x makes a binary literal. For example, bytes
                ' 01 A2 3F become "01-A2-3F" and then A.DBTS = 0x01A23F.
                Dim lDbstring = System.BitConverter.ToString(lDbTs)
                Dim lBusca2 = "A.DBTS = 0x" + lDbstring.Replace("-", "") & ""

                Dim dtArt As DataTable = Nothing
                Select Case mServiceClient
                    Case cServClientEldara
                        ' These single-row lookups by timestamp or code pass 0 where the paging
                        ' methods pass MaxElementos, and give no ordering.
                        dtArt = SbsHlpDb.ArtigosGenericQueryVelvano(lBusca2, "", 0, gl_Settings.DocEncArmazem)
                    Case Else
                        dtArt = SbsHlpDb.ArtigosGenericQuery(lBusca2, "", 0, SbsHlpDb.Atributos.WebAtributos)
                End Select

                ' Only the first matching row is copied. An empty second query is reported
                ' separately from an empty first one: "Artigo não existe." here, and "Não existem
                ' artigos selecionaveis" when no latest timestamp was found at all.
                If dtArt.Rows.Count > 0 Then
                    Dim lRow2 As DataRow
                    lRow2 = dtArt.Rows(0)

                    ' The copy writes straight into Result. On failure the partly filled fields
                    ' stay, but Type, Erro and Message are replaced below.
                    Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(lRow2, Result)
                    If mRes.Type <> EnumResultType.success Then
                        Result.Type = EnumResultType.error
                        Result.Erro = mRes.Erro
                        Result.Message = "DescritoresUltimoAlteradoGet Erro:: " & mRes.Message
                    Else

                    End If
                Else
                    Result.Type = EnumResultType.error
                    Result.Message = "DescritoresUltimoAlteradoGet Erro:: Artigo não existe."
                End If
            Else
                Result.Type = EnumResultType.error
                Result.Message = "DescritoresUltimoAlteradoGet Erro:: Não existem artigos selecionaveis"
            End If

        Catch ex As Exception
            Result.Type = EnumResultType.error
            Result.Message = "DescritoresUltimoAlteradoGet Erro:: " & ex.Message
            Result.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
            gl_Log.WriteEntry(Result.Message, SbsLogger.LogEntryType.EntryError)

        Finally

        End Try

        gl_Log.WriteEntry("DescritoresUltimoAlteradoGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsArtigo), Result), SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Devolve a lista de descritores alterados a partir de uma determinada data
    ''' </summary>
    ''' <param name="desde"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DescritoresAlteradosGet(ByVal MaxElementos As Integer, desde As Byte()) As List(Of SbsArtigo)
        ' Works as an incremental feed: it returns descriptors whose DBTS is strictly greater than
        ' desde, ordered by A.DBTS, and at most MaxElementos of them. The DataUltAlteracao of the
        ' last item received can be passed back as desde to fetch the next batch without repeating
        ' rows.
        Dim Result As New List(Of SbsArtigo)
        Dim lBusca As String = String.Empty

        Dim lBusca2 As String = String.Empty

        gl_Log.WriteEntry("DescritoresAlteradosGet INI  Desde=" & lBusca2 & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        ' This conversion runs before the Try. A Nothing desde therefore makes
        ' BitConverter.ToString raise ArgumentNullException to the caller instead of producing an
        ' error item.
        Dim mDbString = System.BitConverter.ToString(desde)
        ' The binary literal works as in DescritoresUltimoAlteradoGet. The same descriptor
        ' conditions as DescritoresGet are added, so rows with zero ARTOUDES, a non-empty TAXA or
        ' WEB other than -1 are never returned, however recent they are.
        lBusca2 = "A.DBTS > 0x" + mDbString.Replace("-", "") + " AND A.ARTOUDES <> 0 AND A.TAXA='' AND WEB = -1 "      '' escolher apenas descritores

        Try
            Dim dtArt As DataTable
            dtArt = Nothing
            Select Case mServiceClient
                Case cServClientEldara
                    ' The ordering "A.DBTS" is passed to both helpers. It is what keeps the strict
                    ' greater-than filter usable as a resume point between calls.
                    dtArt = SbsHlpDb.ArtigosGenericQueryVelvano(lBusca2, "A.DBTS", MaxElementos, gl_Settings.DocEncArmazem)
                Case Else
                    dtArt = SbsHlpDb.ArtigosGenericQuery(lBusca2, "A.DBTS", MaxElementos, SbsHlpDb.Atributos.WebAtributos)
            End Select

            For Each Row As DataRow In dtArt.Rows
                Dim mArt As New SbsArtigo
                Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(Row, mArt)
                If mRes.Type <> EnumResultType.success Then
                    mArt.Type = EnumResultType.error
                    mArt.Erro = mRes.Erro
                    mArt.Message = "DescritoresAlteradosGet Erro:: Erro na leitura." & vbCrLf & mRes.Message
                End If

                Result.Add(mArt)
            Next
        Catch ex As Exception
            Dim mArt As New SbsArtigo
            mArt.Type = EnumResultType.error
            mArt.Erro = ex.HResult
            mArt.Message = "DescritoresAlteradosGet Erro::  Desde=" & lBusca2 & " MaxElementos=" & MaxElementos.ToString & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("DescritoresAlteradosGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

#End Region

#Region "Componentes"

    ''' <summary>
    ''' Retorna os componentes associados a um artigo Composto
    ''' </summary>
    ''' <param name="Composto">código do composto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ComponentesGet(ByVal Composto As String) As List(Of SbsArtigoComponente)
        ' Lists the components of one composite article ordered by SEQ. Each field is read
        ' directly from the row with NotNull defaults, with no separate copy function. A missing
        ' or failing column therefore ends the whole list with an error item instead of marking a
        ' single row.
        Dim Result As New List(Of SbsArtigoComponente)

        gl_Log.WriteEntry("ComponentesGet INI  Composto" & Composto, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try
            Dim dt As DataTable = Nothing
            Select Case mServiceClient
                Case cServClientEldara
                    ' The Velvano query names the column as OPERAFAC.ARTIGO, while the generic one
                    ' uses plain ARTIGO. Both quote the code through SqlTexto. The Velvano helper
                    ' also receives the warehouse setting.
                    dt = SbsHlpDb.ComponentesGenericQueryVelvano("OPERAFAC.ARTIGO='" & SqlTexto(Composto) & "' ", "SEQ", gl_Settings.DocEncArmazem)
                Case Else
                    dt = SbsHlpDb.ComponentesGenericQuery("ARTIGO='" & SqlTexto(Composto) & "' ", "SEQ")
            End Select

            For Each Row As DataRow In dt.Rows
                Dim mItem As New SbsArtigoComponente
                ' FACTOR holds the component code and ARTIGO the composite. Null text columns
                ' become "" and null numbers become 0, so a component with no stock figure shows
                ' StockDisponivel 0 and not an error.
                mItem.Componente = SbsHlpDb.NotNull(Row("FACTOR"), "")
                mItem.Composto = SbsHlpDb.NotNull(Row("ARTIGO"), "")
                mItem.CustoTeorico = SbsHlpDb.NotNull(Row("CUSTOTEO"), 0)
                mItem.Operacao = SbsHlpDb.NotNull(Row("OPERACAO"), "")
                mItem.Quantidade = SbsHlpDb.NotNull(Row("QUANTIDA"), 0)
                mItem.Sequencia = SbsHlpDb.NotNull(Row("SEQ"), 0)
                mItem.TipoInputacao = SbsHlpDb.NotNull(Row("TIMPUTAC"), 0)
                mItem.StockDisponivel = SbsHlpDb.NotNull(Row("STOCKDISPONIVEL"), 0)

                Result.Add(mItem)
            Next
        Catch ex As Exception
            ' On failure, the one error item appended to the result is an SbsArtigoComponente. Its
            ' Composto field is left unset, and the code appears only in Message.
            Dim mArt As New SbsArtigoComponente
            mArt.Type = EnumResultType.error
            mArt.Message = "ComponentesGet Erro::  Composto=" & Composto & vbCrLf & ex.Message
            mArt.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntryEx(mArt.Message, SbsLogger.LogEntryType.EntryError, 1, True)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        End Try

        gl_Log.WriteEntry("ComponentesGet FIM  Num. Elementos returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function


#End Region


#Region "Artigos"
    ''' <summary>
    ''' Retorna informação de um artigo dado o seu código
    ''' </summary>
    ''' <param name="Codigo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigoGet(ByVal Codigo As String) As SbsArtigo
        Dim Result As SbsArtigo = Nothing
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntry("ArtigoGet INI  Codigo=" & Codigo, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        ' Result exists before the Try, so the method always returns an entity. An unknown code
        ' gives Type error with "não existe". A row that fails to copy gives Type error with the
        ' copy message appended.
        Result = New SbsArtigo
        Try
            Dim dtArt As DataTable = Nothing
            Select Case mServiceClient
                Case cServClientEldara
                    ' Exact match on A.CODIGO with quotes doubled by SqlTexto. A code containing
                    ' an apostrophe such as D'X becomes 'D''X' and still matches the stored value.
                    ' Max 0 and no ordering are passed because at most the first row is used.
                    dtArt = SbsHlpDb.ArtigosGenericQueryVelvano("A.CODIGO='" & SqlTexto(Codigo) & "'", "", 0, gl_Settings.DocEncArmazem)
                Case Else
                    dtArt = SbsHlpDb.ArtigosGenericQuery("A.CODIGO='" & SqlTexto(Codigo) & "'", "", 0, SbsHlpDb.Atributos.WebAtributos)
            End Select
            If dtArt.Rows.Count > 0 Then
                Dim lRow As DataRow
                lRow = dtArt.Rows(0)
                ' Only the first row is read. If the helper returned several rows for the same
                ' code, the rest would be ignored.
                Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(lRow, Result)
                If mRes.Type <> EnumResultType.success Then
                    Result.Type = EnumResultType.error
                    Result.Erro = mRes.Erro
                    Result.Message = "ArtigoGet Erro:: Artigo <" & Codigo & "> erro na leitura." & vbCrLf & mRes.Message
                Else

                End If
            Else
                Result.Type = EnumResultType.error
                Result.Message = "ArtigoGet Erro:: Artigo <" & Codigo & "> não existe."
            End If
        Catch ex As Exception
            Result.Type = EnumResultType.error
            Result.Message = "ArtigoGet Erro::  Codigo=" & Codigo & ex.Message
            Result.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
            gl_Log.WriteEntry(Result.Message, SbsLogger.LogEntryType.EntryError)

        Finally

        End Try

        gl_Log.WriteEntry("ArtigoGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsArtigo), Result), SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Retorna a lista de artigos 
    ''' </summary>
    ''' <param name="DesdeExclusive">Codigo a partir do qual os clientes serão retornados (não inclui este codigo. Deixar em branco para selecionar a partir do primeiro </param>
    ''' <param name="MaxElementos">Numero de elementos a ler deste o elemento indicado acima</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigosGet(ByVal DesdeExclusive As String, ByVal MaxElementos As Integer) As List(Of SbsArtigo)
        ' Same paging and error scheme as DescritoresGet. The only filter is the exclusive
        ' starting code, so taxes, descriptors and articles with any WEB value are all included.
        Dim Result As New List(Of SbsArtigo)
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntryEx("ArtigosGet INI  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, CLng(gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug), True)
        gl_Log.WriteEntry("ArtigosGet INI  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try
            ' An empty DesdeExclusive gives A.CODIGO>'', which admits every non-empty code.
            ' Passing the last code of one batch continues after it.
            lBusca = "A.CODIGO>'" & SqlTexto(DesdeExclusive) & "'"

            Dim dtArt As DataTable = Nothing
            Select Case mServiceClient
                Case cServClientEldara
                    dtArt = SbsHlpDb.ArtigosGenericQueryVelvano(lBusca, "", MaxElementos, gl_Settings.DocEncArmazem)
                Case Else
                    dtArt = SbsHlpDb.ArtigosGenericQuery(lBusca, "", MaxElementos, SbsHlpDb.Atributos.WebAtributos)
            End Select

            For Each Row As DataRow In dtArt.Rows
                Dim mArt As New SbsArtigo
                Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(Row, mArt)
                If mRes.Type <> EnumResultType.success Then
                    mArt.Type = EnumResultType.error
                    mArt.Erro = mRes.Erro
                    mArt.Message = "ArtigosGet Erro:: Erro na leitura." & vbCrLf & mRes.Message
                End If
                Result.Add(mArt)
            Next
        Catch ex As Exception
            Dim mArt As New SbsArtigo
            mArt.Type = EnumResultType.error
            mArt.Message = "ArtigosGet Erro::  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString & vbCrLf & ex.Message
            mArt.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntryEx(mArt.Message, SbsLogger.LogEntryType.EntryError, 1, True)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntryEx("ArtigosGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, 1, True)
        gl_Log.WriteEntry("ArtigosGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Devolve o artigo alterado mais recentemente
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigosUltimoAlteradoGet() As SbsArtigo
        Dim Result As SbsArtigo = Nothing
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntry("ArtigoUltimoAlteradoGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        ' Same two-step lookup as DescritoresUltimoAlteradoGet, but the latest timestamp comes
        ' from ArtigosUltimoAlterado. The reload by exact DBTS has no descriptor conditions.
        Result = New SbsArtigo
        Try
            Dim dtUltAlt As DataTable = SbsHlpDb.ArtigosUltimoAlterado
            If dtUltAlt.Rows.Count > 0 Then
                Dim lRow As DataRow
                lRow = dtUltAlt.Rows(0)
                ' The DBTS value read here is cast to a byte array and rendered as a hex literal
                ' for the equality lookup below.
                Dim lDbTs As Byte() = SbsHlpDb.NotNull(lRow("DBTS"), "")
                Dim lDbstring = System.BitConverter.ToString(lDbTs)
                Dim lBusca2 = "A.DBTS = 0x" + lDbstring.Replace("-", "") & ""

                Dim dtArt As DataTable = Nothing
                Select Case mServiceClient
                    Case cServClientEldara
                        dtArt = SbsHlpDb.ArtigosGenericQueryVelvano(lBusca2, "", 0, gl_Settings.DocEncArmazem)
                    Case Else
                        dtArt = SbsHlpDb.ArtigosGenericQuery(lBusca2, "", 0, SbsHlpDb.Atributos.WebAtributos)
                End Select

                If dtArt.Rows.Count > 0 Then
                    Dim lRow2 As DataRow
                    lRow2 = dtArt.Rows(0)

                    Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(lRow2, Result)
                    If mRes.Type <> EnumResultType.success Then
                        Result.Type = EnumResultType.error
                        Result.Erro = mRes.Erro
                        Result.Message = "ArtigosUltimoAlteradoGet Erro:: " & mRes.Message
                    Else

                    End If
                Else
                    Result.Type = EnumResultType.error
                    Result.Message = "ArtigosUltimoAlteradoGet Erro:: Artigo não existe."
                End If
            Else
                Result.Type = EnumResultType.error
                Result.Message = "ArtigosUltimoAlteradoGet Erro:: Não existem artigos selecionaveis"
            End If

        Catch ex As Exception
            Result.Type = EnumResultType.error
            Result.Message = "ArtigoUltimoAlteradoGet Erro:: " & ex.Message
            Result.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
            gl_Log.WriteEntry(Result.Message, SbsLogger.LogEntryType.EntryError)

        Finally

        End Try

        gl_Log.WriteEntry("ArtigoUltimoAlteradoGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsArtigo), Result), SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function


    ''' <summary>
    ''' Devolve a lista de artigos alterados a partir de uma determinada data
    ''' </summary>
    ''' <param name="desde"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigosAlteradosGet(ByVal MaxElementos As Integer, desde As Byte()) As List(Of SbsArtigo)
        Dim Result As New List(Of SbsArtigo)
        Dim lBusca As String = String.Empty
        Dim lBusca2 As String = String.Empty

        ' As in the descriptor feed, this conversion runs outside the Try, so a Nothing desde
        ' surfaces as an exception and not as an error item.
        Dim mDbString = System.BitConverter.ToString(desde)

        ' Only a strict greater-than on DBTS, without the descriptor conditions. Ordered by
        ' A.DBTS, it gives every changed article after desde in change order, up to MaxElementos
        ' rows.
        lBusca2 = "A.DBTS > 0x" + mDbString.Replace("-", "") & ""

        gl_Log.WriteEntry("ArtigosAlteradosGet INI  Desde=" & lBusca2 & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try
            Dim dtArt As DataTable = Nothing
            Select Case mServiceClient
                Case cServClientEldara
                    dtArt = SbsHlpDb.ArtigosGenericQueryVelvano(lBusca2, "A.DBTS", MaxElementos, gl_Settings.DocEncArmazem)
                Case Else
                    dtArt = SbsHlpDb.ArtigosGenericQuery(lBusca2, "A.DBTS", MaxElementos, SbsHlpDb.Atributos.WebAtributos)
            End Select

            For Each Row As DataRow In dtArt.Rows
                Dim mArt As New SbsArtigo
                Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(Row, mArt)
                If mRes.Type <> EnumResultType.success Then
                    mArt.Type = EnumResultType.error
                    mArt.Erro = mRes.Erro
                    mArt.Message = "ArtigosGet Erro:: Erro na leitura." & vbCrLf & mRes.Message
                End If

                Result.Add(mArt)
            Next
        Catch ex As Exception
            Dim mArt As New SbsArtigo
            mArt.Type = EnumResultType.error
            mArt.Erro = ex.HResult
            mArt.Message = "ArtigosAlteradosGet Erro::  Desde=" & lBusca2 & " MaxElementos=" & MaxElementos.ToString & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("ArtigosAlteradosGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Retorna a lista de artigos que contem a string Contem no seu código
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigosContemNoCodigoGet(ByVal DesdeExclusive As String, ByVal MaxElementos As Integer, ByVal Contem As String) As List(Of SbsArtigo)
        ' Combines the exclusive code cursor with a substring match on the code, so results can be
        ' paged the same way as ArtigosGet.
        Dim Result As New List(Of SbsArtigo)
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntry("ArtigosContemNoCodigoGet INI  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString & " Contem=" & Contem, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        ' This filter is built before the Try. Both values pass through SqlTexto, which only
        ' doubles quotes, so % or _ inside Contem still act as LIKE wildcards. An empty Contem
        ' gives LIKE '%%', which matches every code.
        lBusca = "A.CODIGO>'" & SqlTexto(DesdeExclusive) & "' AND A.CODIGO LIKE '%" + SqlTexto(Contem) + "%' "

        Try

            Dim dtArt As DataTable = Nothing
            Select Case mServiceClient
                Case cServClientEldara
                    dtArt = SbsHlpDb.ArtigosGenericQueryVelvano(lBusca, "", MaxElementos, gl_Settings.DocEncArmazem)
                Case Else
                    dtArt = SbsHlpDb.ArtigosGenericQuery(lBusca, "", MaxElementos, SbsHlpDb.Atributos.WebAtributos)
            End Select

            For Each Row As DataRow In dtArt.Rows
                Dim mArt As New SbsArtigo
                Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(Row, mArt)
                If mRes.Type <> EnumResultType.success Then
                    mArt.Erro = mRes.Erro
                    mArt.Type = EnumResultType.error
                    mArt.Message = "ArtigosContemNoCodigoGet Erro:: Erro na leitura." & vbCrLf & mRes.Message
                End If
                Result.Add(mArt)
            Next
        Catch ex As Exception
            Dim mArt As New SbsArtigo
            mArt.Type = EnumResultType.error
            mArt.Erro = ex.HResult
            mArt.Message = "ArtigosContemNoCodigoGet Erro::  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString & " Contem=" & Contem & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("ArtigosContemNoCodigoGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Devolve o pvp de um artigo para um determinado cliente
    ''' </summary>
    ''' <param name="Artigo">Codigo do artigo</param>
    ''' <param name="Cliente"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigoPvpParaClienteGet(ByVal Artigo As String, ByVal Cliente As String) As Double
        ' Result is only filled in the Catch, for logging before the rethrow. The value returned
        ' is lPvpFinal. Unlike the rest of the class, a failure here reaches the caller as an
        ' exception.
        Dim Result As SbsResult = Nothing


        Dim lPrcVenda1 As Double = 0.0 'o preco unitario que se pode calcular ou ler da tabela
        Dim lPrcVenda2 As Double = 0.0 'o preco unitario que se pode calcular ou ler da tabela
        Dim lPrcVenda3 As Double = 0.0 'o preco unitario que se pode calcular ou ler da tabela
        Dim lPvpFinal As Double = 0 'Pvp aplicado ao cliente depois de descontos adicionais

        Dim lCodFamilia As Integer = 0
        Dim lNivelCliente As Integer = 0
        Dim lLinhaPrecos As Integer = 0
        Dim lRow As DataRow = Nothing

        gl_Log.WriteEntry("ArtigoPvpParaClienteGet INI  Artigo=" & Artigo & " Cliente=" & Cliente, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try

            '1. Primeiro codigo da familia e o nivel de preco do cliente
            Dim dtClientesLight As DataTable = SbsHlpDb.ClientesGenericQueryLight("C.[CODIGO]='" & SqlTexto(Cliente) & "' ", "")  'nivel de preco e familia
            If dtClientesLight.Rows.Count > 0 Then
                lRow = dtClientesLight.Rows(0)
                ' Val reads the leading numeric part of GRUPO. For example, "3" gives 3, "3A"
                ' gives 3, and text with no leading digits gives 0. If the client is not found,
                ' lNivelCliente and lLinhaPrecos stay 0.
                lNivelCliente = Val(SbsHlpDb.NotNull(lRow("GRUPO"), 0))
                lLinhaPrecos = SbsHlpDb.NotNull(lRow("LINPRECO"), 0)
            End If

            ' The article's Familia is read the same way through Val. An unknown article leaves
            ' lCodFamilia at 0, which is then passed to the discount plan lookup.
            Dim dtArtLight As DataTable = SbsHlpDb.ArtigosGenericQueryLight("A.CODIGO='" & SqlTexto(Artigo) & "'", "")  'nivel de preco e familia
            If dtArtLight.Rows.Count > 0 Then
                lRow = dtArtLight.Rows(0)
                lCodFamilia = Val(SbsHlpDb.NotNull(lRow("Familia"), 0))
            End If


            'para cada preco
            Dim dtPrecoVenda As DataTable = Nothing
            dtPrecoVenda = SbsHlpDb.ArtigosPrecoVendaGet(Artigo, 0, 1)
            If dtPrecoVenda.Rows.Count > 0 Then
                lRow = dtPrecoVenda.Rows(0)
                lPrcVenda1 = SbsHlpDb.NotNull(lRow("UnitPrice"), 0)
            End If

            dtPrecoVenda = SbsHlpDb.ArtigosPrecoVendaGet(Artigo, 0, 2)
            If dtPrecoVenda.Rows.Count > 0 Then
                lRow = dtPrecoVenda.Rows(0)
                lPrcVenda2 = SbsHlpDb.NotNull(lRow("UnitPrice"), 0)
            End If

            dtPrecoVenda = SbsHlpDb.ArtigosPrecoVendaGet(Artigo, 0, 3)
            If dtPrecoVenda.Rows.Count > 0 Then
                lRow = dtPrecoVenda.Rows(0)
                lPrcVenda3 = SbsHlpDb.NotNull(lRow("UnitPrice"), 0)
            End If

            'calculo do PvpFinal
            Dim lDiscontoEsp1 As Double = 0.0
            Dim lDiscontoEsp2 As Double = 0.0
            Dim lDiscontoEsp3 As Double = 0.0
            Dim lDiscontoEspLinhaPreco As Double = 0.0
            ' The discount plan is keyed by family and client level. If the client or the article
            ' was not found, the lookup runs with 0 for that key. If no plan row comes back, all
            ' three discounts and the plan's price line stay 0.
            Dim dtPlanoDesconto As DataTable = SbsHlpDb.ArtigosPlanoDescontosGet(lCodFamilia, lNivelCliente)
            If dtPlanoDesconto.Rows.Count > 0 Then
                lRow = dtPlanoDesconto.Rows(0)

                lDiscontoEsp1 = SbsHlpDb.NotNull(lRow("Discount1"), 0)
                lDiscontoEsp2 = SbsHlpDb.NotNull(lRow("Discount2"), 0)
                lDiscontoEsp3 = SbsHlpDb.NotNull(lRow("Discount3"), 0)

                lDiscontoEspLinhaPreco = SbsHlpDb.NotNull(lRow("PriceLineID"), 0)
            End If

            'Calculo de PvpFinal
            lPvpFinal = lPrcVenda1
            If (lLinhaPrecos = 1) Then lPvpFinal = lPrcVenda1
            If (lLinhaPrecos = 2) Then lPvpFinal = lPrcVenda2
            If (lLinhaPrecos = 3) Then lPvpFinal = lPrcVenda3

            If (lDiscontoEspLinhaPreco = 1) Then lPvpFinal = lPrcVenda1
            If (lDiscontoEspLinhaPreco = 2) Then lPvpFinal = lPrcVenda2
            If (lDiscontoEspLinhaPreco = 3) Then lPvpFinal = lPrcVenda3

            ' Each non-zero discount is a percentage applied to the already reduced price, so the
            ' discounts compound. For example, price 100 with 10, 5 and 0 gives 90, then 85.5. A
            ' zero base price skips the discounts and returns 0.
            If (lPvpFinal <> 0) Then
                If (lDiscontoEsp1 <> 0) Then
                    lDiscontoEsp1 = lDiscontoEsp1 / 100
                    lPvpFinal = lPvpFinal - (lPvpFinal * lDiscontoEsp1)
                End If

                If (lDiscontoEsp2 <> 0) Then
                    lDiscontoEsp2 = lDiscontoEsp2 / 100
                    lPvpFinal = lPvpFinal - (lPvpFinal * lDiscontoEsp2)
                End If

                If (lDiscontoEsp3 <> 0) Then
                    lDiscontoEsp3 = lDiscontoEsp3 / 100
                    lPvpFinal = lPvpFinal - (lPvpFinal * lDiscontoEsp3)
                End If
            End If

        Catch ex As Exception
            ' This SbsResult is built only to form the log message. Throw rethrows the original
            ' exception with its stack, so the final log entry is not written on failure.
            Result = New SbsResult
            Result.Type = EnumResultType.error
            Result.Message = "ArtigoPvpParaClienteGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
            gl_Log.WriteEntry(Result.Message, SbsLogger.LogEntryType.EntryError)
            Throw
        Finally

        End Try

        gl_Log.WriteEntry("ArtigoPvpParaClienteGet FIM  pvpfinal=" & lPvpFinal.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return lPvpFinal
    End Function

    ''' <summary>
    ''' Devolve informação do artigo que representa os portes 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigoPortesGet() As SbsArtigo
        Dim Result As SbsArtigo = Nothing
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntry("ArtigoPortesGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Result = New SbsArtigo
        Try
            ' The article code comes from configuration and not from the caller. An empty setting
            ' short-circuits to an error entity without querying. A configured code that matches
            ' nothing gives "não existe".
            Dim lArtigoCodigo As String = gl_Settings.DefaultArtPortes
            If (lArtigoCodigo <> "") Then
                Dim dtArt As DataTable = Nothing
                Select Case mServiceClient
                    Case cServClientEldara
                        dtArt = SbsHlpDb.ArtigosGenericQueryVelvano("A.CODIGO='" & lArtigoCodigo & "'", "", 0, gl_Settings.DocEncArmazem)
                    Case Else
                        dtArt = SbsHlpDb.ArtigosGenericQuery("A.CODIGO='" & lArtigoCodigo & "'", "", 0, SbsHlpDb.Atributos.WebAtributos)
                End Select

                If dtArt.Rows.Count > 0 Then
                    Dim lRow As DataRow
                    lRow = dtArt.Rows(0)
                    ' The copy result's message is prefixed "ArtigoGet" here, while the not-found
                    ' and unset messages below use "ArtigoPortesGet". A search of logs for this
                    ' method should look for both prefixes.
                    Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(lRow, Result)
                    If mRes.Type <> EnumResultType.success Then
                        Result.Type = EnumResultType.error
                        Result.Erro = mRes.Erro
                        Result.Message = "ArtigoGet Erro:: Artigo <" & lArtigoCodigo & "> erro na leitura." & vbCrLf & mRes.Message
                    End If
                Else
                    Result.Type = EnumResultType.error
                    Result.Message = "ArtigoPortesGet Erro:: Artigo <" & lArtigoCodigo & "> não existe."
                End If
            Else
                Result.Type = EnumResultType.error
                Result.Message = "ArtigoPortesGet Erro:: Artigo para portes não se encontra definido."
            End If

        Catch ex As Exception
            Result.Type = EnumResultType.error
            Result.Message = "ArtigoPortesGet Erro:: " & ex.Message
            Result.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
            gl_Log.WriteEntry(Result.Message, SbsLogger.LogEntryType.EntryError)

        Finally

        End Try

        gl_Log.WriteEntry("ArtigoPortesGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsArtigo), Result), SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

#End Region

#Region "Familias"
    ''' <summary>
    ''' Retorna informação de uma Familia dado o seu código
    ''' </summary>
    ''' <param name="Codigo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FamiliaGet(ByVal Codigo As String) As SbsFamilia
        Dim Result As SbsFamilia = Nothing

        gl_Log.WriteEntry("FamiliaGet INI  Codigo=" & Codigo, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        ' Returns a non-Nothing family entity in every case. Unknown codes and copy failures are
        ' reported through Type and Message.
        Result = New SbsFamilia
        Try
            ' Families never branch on mServiceClient: the generic helper is always used, with
            ' WebAtributos. The filter is an exact match on COD with quotes doubled.
            Dim dt As DataTable = SbsHlpDb.FamiliasGenericQuery("COD='" & SqlTexto(Codigo) & "'", "", 0, SbsHlpDb.Atributos.WebAtributos)

            If dt.Rows.Count > 0 Then
                Dim lRow As DataRow
                lRow = dt.Rows(0)
                Dim mRes As SbsResult = CopyFamiliaFromGCRowToEntity(lRow, Result)
                If mRes.Type <> EnumResultType.success Then
                    Result.Type = EnumResultType.error
                    Result.Erro = mRes.Erro
                    Result.Message = "FamiliaGet Erro:: Familia <" & Codigo & "> erro na leitura." & vbCrLf & mRes.Message
                End If
            Else
                Result.Type = EnumResultType.error
                Result.Message = "FamiliaGet Erro:: Familia <" & Codigo & "> não existe."
            End If
        Catch ex As Exception
            Result.Type = EnumResultType.error
            Result.Message = "FamiliaGet Erro::  Codigo=" & Codigo & vbCrLf & ex.Message
            Result.Erro = ex.HResult

            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
            gl_Log.WriteEntry(Result.Message, SbsLogger.LogEntryType.EntryError)

        Finally

        End Try

        gl_Log.WriteEntry("FamiliaGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsFamilia), Result), SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result

    End Function

    ''' <summary>
    ''' Retorna a lista de familias com ralvoVik = -1 
    ''' </summary>
    ''' <param name="DesdeExclusive">Codigo a partir do qual os clientes serão retornados (não inclui este codigo. Deixar em branco para selecionar a partir do primeiro </param>
    ''' <param name="MaxElementos">Numero de elementos a ler deste o elemento indicado acima</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FamiliasGet(ByVal DesdeExclusive As String, ByVal MaxElementos As Integer) As List(Of SbsFamilia)
        Dim Result As New List(Of SbsFamilia)
        gl_Log.WriteEntry("FamiliasGet INI  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' IIf evaluates both branches, and both produce the same text for an empty code. So
            ' COD > '' is used at the start, and the strict comparison continues after a given
            ' code. Ordering by COD then GRUPO keeps the cursor consistent.
            Dim dt As DataTable = SbsHlpDb.FamiliasGenericQuery("COD >'" & IIf(DesdeExclusive = "", "", SqlTexto(DesdeExclusive)) & "' ", "COD ASC, GRUPO ASC ", MaxElementos, SbsHlpDb.Atributos.WebAtributos)
            For Each Row As DataRow In dt.Rows
                Dim mFamilia As New SbsFamilia
                Dim mRes As SbsResult = CopyFamiliaFromGCRowToEntity(Row, mFamilia)
                ' A row that fails to copy keeps its place in the list with Type error. Erro is
                ' not copied from the result here, so callers should rely on Type and Message.
                If mRes.Type <> EnumResultType.success Then
                    mFamilia.Type = EnumResultType.error
                    mFamilia.Message = "FamiliasGet Erro:: Erro na leitura." & vbCrLf & mRes.Message
                End If
                Result.Add(mFamilia)
            Next
        Catch ex As Exception
            Dim mFamilia As New SbsFamilia
            mFamilia.Type = EnumResultType.error
            mFamilia.Erro = ex.HResult
            mFamilia.Message = "FamiliasGet Erro::  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then mFamilia.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mFamilia)
            gl_Log.WriteEntry(mFamilia.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try
        gl_Log.WriteEntry("FamiliasGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Devolve a lista de familias alteradas a partir de 
    ''' </summary>
    ''' <param name="desde">Timestamp</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FamiliasAlteradasGet(ByVal MaxElementos As Integer, desde As Byte()) As List(Of SbsFamilia)
        Dim Result As New List(Of SbsFamilia)
        Dim lBusca2 As String

        Dim mDbString = System.BitConverter.ToString(desde)
        ' Unlike the article and descriptor feeds, this comparison is inclusive. Passing the DBTS
        ' of the last family received returns that family again, so a caller looping on it should
        ' drop an item equal to the previous last one.
        lBusca2 = "DBTS >= 0x" + mDbString.Replace("-", "") & ""

        gl_Log.WriteEntry("FamiliasAlteradasGet INI  Desde=" & lBusca2 & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try
            ' No ordering is passed, and MaxElementos limits the count. The DataUltAlteracao on
            ' each returned family is the raw DBTS byte array, ready to be passed back as desde.
            Dim dtArt As DataTable = SbsHlpDb.FamiliasGenericQuery(lBusca2, "", MaxElementos, SbsHlpDb.Atributos.WebAtributos)

            For Each Row As DataRow In dtArt.Rows
                Dim mArt As New SbsFamilia
                Dim mRes As SbsResult = CopyFamiliaFromGCRowToEntity(Row, mArt)
                If mRes.Type <> EnumResultType.success Then
                    mArt.Type = EnumResultType.error
                    mArt.Erro = mRes.Erro
                    mArt.Message = "FamiliasAlteradasGet Erro:: Erro na leitura." & vbCrLf & mRes.Message
                End If

                Result.Add(mArt)
            Next
        Catch ex As Exception
            Dim mFam As New SbsFamilia
            mFam.Type = EnumResultType.error
            mFam.Erro = ex.HResult
            mFam.Message = "FamiliasAlteradasGet Erro::  Desde=" & lBusca2 & " MaxElementos=" & MaxElementos.ToString & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then mFam.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mFam)
            gl_Log.WriteEntry(mFam.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("FamiliasAlteradasGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function


#End Region

#Region "Taxas adicionais"
    ''' <summary>
    ''' Retorna a lista de taxas adicionais que afetam o artigo 
    ''' </summary>
    ''' <param name="artigo">O codigo do artigo</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TaxasAdicionaisArtigoGet(ByVal artigo As String) As List(Of SbsTaxaAdicional)
        ' Finds the additional tax that applies to one article through a cascade of exception
        ' rows, most specific first. At most one stage adds an item, because lFound stops the
        ' later ones. An article with no matching exception at any level returns an empty list.
        Dim Result As New List(Of SbsTaxaAdicional)
        Dim lBusca As String = String.Empty
        Dim lFound As Boolean = False
        Dim lRowArt As DataRow = Nothing
        Dim dtExcep As DataTable = Nothing


        gl_Log.WriteEntry("TaxasAdicionaisArtigoGet INI  artigo=" & artigo, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try


            '1. procurar o produto nas excepcoes
            lBusca = "GRUPO='*' AND FAMILIA='*' AND SUBFAM='*' AND ARTIGO='" & SqlTexto(artigo) & "' "
            dtExcep = SbsHlpDb.TxAdicionaisExcepcoesGenericQuery(lBusca, "GRUPO,FAMILIA,SUBFAM,ARTIGO", 0)
            If dtExcep.Rows.Count > 0 Then
                Dim mTaxa As SbsTaxaAdicional
                ' TaxaAdicionalGet does not throw for an unknown code. If ECOVALOR names a tax
                ' that does not exist, the added item is an error entity with "não existe ou
                ' inactiva".
                mTaxa = TaxaAdicionalGet(dtExcep.Rows(0)("ECOVALOR"))
                Result.Add(mTaxa)
                lFound = True
            End If

            'localizar o  artigo
            If Not lFound Then
                ' The article row is needed for its GRUPO, FAMILIA and SUBFAMILIA. This lookup
                ' always uses the generic helper, whatever mServiceClient is set to.
                Dim dtArt As DataTable = SbsHlpDb.ArtigosGenericQuery("A.CODIGO='" & SqlTexto(artigo) & "'", "", 0, SbsHlpDb.Atributos.WebAtributos)
                If dtArt.Rows.Count > 0 Then
                    lRowArt = dtArt.Rows(0)
                Else
                    ' An unknown article adds an error item and sets lFound, so none of the group,
                    ' family or subfamily stages run. This also keeps lRowArt from being read
                    ' while it is still Nothing.
                    Dim mTaxa As New SbsTaxaAdicional
                    mTaxa.Type = EnumResultType.error
                    mTaxa.Message = "TaxasAdicionaisArtigoGet Erro:: Artigo <" & artigo & "> não existe."
                    Result.Add(mTaxa)
                    lFound = True
                End If
            End If

            '2. procurar grupo
            If Not lFound Then
                ' Stage two matches the article's group with wildcards below it. Because it runs
                ' before the family and subfamily stages, a group-wide exception takes precedence
                ' over narrower ones for the same article.
                lBusca = "GRUPO='" & lRowArt("GRUPO") & "' AND FAMILIA='*' AND SUBFAM='*' AND ARTIGO='*' "
                dtExcep = SbsHlpDb.TxAdicionaisExcepcoesGenericQuery(lBusca, "GRUPO,FAMILIA,SUBFAM,ARTIGO", 0)
                If dtExcep.Rows.Count > 0 Then
                    Dim mTaxa As SbsTaxaAdicional
                    mTaxa = TaxaAdicionalGet(dtExcep.Rows(0)("ECOVALOR"))
                    Result.Add(mTaxa)
                    lFound = True
                End If
            End If

            '3. procurar familia
            If Not lFound Then
                ' Stage three requires both group and family to match, with wildcards for
                ' subfamily and article. It is reached only when no article-level or group-level
                ' exception exists.
                lBusca = "GRUPO='" & lRowArt("GRUPO") & "' AND FAMILIA='" & lRowArt("FAMILIA") & "' AND SUBFAM='*' AND ARTIGO='*' "
                dtExcep = SbsHlpDb.TxAdicionaisExcepcoesGenericQuery(lBusca, "GRUPO,FAMILIA,SUBFAM,ARTIGO", 0)
                If dtExcep.Rows.Count > 0 Then
                    Dim mTaxa As SbsTaxaAdicional
                    mTaxa = TaxaAdicionalGet(dtExcep.Rows(0)("ECOVALOR"))
                    Result.Add(mTaxa)
                    lFound = True
                End If
            End If

            '4. proscurar sufamilia
            If Not lFound Then
                ' The last stage reads SUBFAMILIA from the article row and compares it with the
                ' exception table's SUBFAM column. A miss here leaves the list empty.
                lBusca = "GRUPO='" & lRowArt("GRUPO") & "' AND FAMILIA='" & lRowArt("FAMILIA") & "' AND SUBFAM='" & lRowArt("SUBFAMILIA") & "' AND ARTIGO='*' "
                dtExcep = SbsHlpDb.TxAdicionaisExcepcoesGenericQuery(lBusca, "GRUPO,FAMILIA,SUBFAM,ARTIGO", 0)
                If dtExcep.Rows.Count > 0 Then
                    Dim mTaxa As SbsTaxaAdicional
                    mTaxa = TaxaAdicionalGet(dtExcep.Rows(0)("ECOVALOR"))
                    Result.Add(mTaxa)
                    lFound = True
                End If
            End If

        Catch ex As Exception
            ' An exception in any stage appends an error item after whatever was already added.
            ' For example, if stage one added a tax and a later call failed, the list holds that
            ' tax plus the error.
            Dim mTaxa As New SbsTaxaAdicional
            mTaxa.Type = EnumResultType.error
            mTaxa.Erro = ex.HResult
            mTaxa.Message = "TaxasAdicionaisArtigoGet Erro::  artigo=" & artigo & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then mTaxa.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mTaxa)
            gl_Log.WriteEntry(mTaxa.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisArtigoGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Same four-stage cascade as TaxasAdicionaisArtigoGet with identical filters and stop rules.
    ''' The difference is that each match is resolved through TaxaAdicionalExGet into the extended
    ''' entity, which also carries the description columns.
    ''' </summary>
    Public Function TaxasAdicionaisExArtigoGet(ByVal artigo As String) As List(Of SbsTaxaAdicionalEx)
        Dim Result As New List(Of SbsTaxaAdicionalEx)
        Dim lBusca As String = String.Empty
        Dim lFound As Boolean = False
        Dim lRowArt As DataRow = Nothing
        Dim dtExcep As DataTable = Nothing


        gl_Log.WriteEntry("TaxasAdicionaisExArtigoGet INI  artigo=" & artigo, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try


            '1. procurar o produto nas excepcoes
            lBusca = "GRUPO='*' AND FAMILIA='*' AND SUBFAM='*' AND ARTIGO='" & SqlTexto(artigo) & "' "
            dtExcep = SbsHlpDb.TxAdicionaisExcepcoesGenericQuery(lBusca, "GRUPO,FAMILIA,SUBFAM,ARTIGO", 0)
            If dtExcep.Rows.Count > 0 Then
                Dim mTaxa As SbsTaxaAdicionalEx
                ' ECOVALOR is the tax code. The extended lookup returns an error entity rather
                ' than throwing when the code is unknown.
                mTaxa = TaxaAdicionalExGet(dtExcep.Rows(0)("ECOVALOR"))
                Result.Add(mTaxa)
                lFound = True
            End If

            'localizar o  artigo
            If Not lFound Then
                Dim dtArt As DataTable = SbsHlpDb.ArtigosGenericQuery("A.CODIGO='" & SqlTexto(artigo) & "'", "", 0, SbsHlpDb.Atributos.WebAtributos)
                If dtArt.Rows.Count > 0 Then
                    lRowArt = dtArt.Rows(0)
                Else
                    Dim mTaxa As New SbsTaxaAdicionalEx
                    mTaxa.Type = EnumResultType.error
                    mTaxa.Message = "TaxasAdicionaisExArtigoGet Erro:: Artigo <" & artigo & "> não existe."
                    Result.Add(mTaxa)
                    lFound = True
                End If
            End If

            '2. procurar grupo
            If Not lFound Then
                lBusca = "GRUPO='" & lRowArt("GRUPO") & "' AND FAMILIA='*' AND SUBFAM='*' AND ARTIGO='*' "
                dtExcep = SbsHlpDb.TxAdicionaisExcepcoesGenericQuery(lBusca, "GRUPO,FAMILIA,SUBFAM,ARTIGO", 0)
                If dtExcep.Rows.Count > 0 Then
                    Dim mTaxa As SbsTaxaAdicionalEx
                    mTaxa = TaxaAdicionalExGet(dtExcep.Rows(0)("ECOVALOR"))
                    Result.Add(mTaxa)
                    lFound = True
                End If
            End If

            '3. procurar familia
            If Not lFound Then
                lBusca = "GRUPO='" & lRowArt("GRUPO") & "' AND FAMILIA='" & lRowArt("FAMILIA") & "' AND SUBFAM='*' AND ARTIGO='*' "
                dtExcep = SbsHlpDb.TxAdicionaisExcepcoesGenericQuery(lBusca, "GRUPO,FAMILIA,SUBFAM,ARTIGO", 0)
                If dtExcep.Rows.Count > 0 Then
                    Dim mTaxa As SbsTaxaAdicionalEx
                    mTaxa = TaxaAdicionalExGet(dtExcep.Rows(0)("ECOVALOR"))
                    Result.Add(mTaxa)
                    lFound = True
                End If
            End If

            '4. proscurar sufamilia
            If Not lFound Then
                lBusca = "GRUPO='" & lRowArt("GRUPO") & "' AND FAMILIA='" & lRowArt("FAMILIA") & "' AND SUBFAM='" & lRowArt("SUBFAMILIA") & "' AND ARTIGO='*' "
                dtExcep = SbsHlpDb.TxAdicionaisExcepcoesGenericQuery(lBusca, "GRUPO,FAMILIA,SUBFAM,ARTIGO", 0)
                If dtExcep.Rows.Count > 0 Then
                    Dim mTaxa As SbsTaxaAdicionalEx
                    mTaxa = TaxaAdicionalExGet(dtExcep.Rows(0)("ECOVALOR"))
                    Result.Add(mTaxa)
                    lFound = True
                End If
            End If

        Catch ex As Exception
            Dim mTaxa As New SbsTaxaAdicionalEx
            mTaxa.Type = EnumResultType.error
            mTaxa.Message = "TaxasAdicionaisExArtigoGet Erro::  artigo=" & artigo & vbCrLf & ex.Message
            mTaxa.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then mTaxa.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mTaxa)
            gl_Log.WriteEntry(mTaxa.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisExArtigoGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Retorna a lista global de todas as taxas adicionais
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TaxasAdicionaisGet() As List(Of SbsTaxaAdicional)
        Dim Result As New List(Of SbsTaxaAdicional)


        gl_Log.WriteEntry("TaxasAdicionaisGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' Selects every active additional tax: a non-empty TAXA, ARTOUDES -1 and INACTIVO 0,
            ' ordered by AR.CODIGO with no row limit. The final False is the one difference from
            ' TaxasAdicionaisExGet.
            Dim dtTaxas As DataTable = SbsHlpDb.TxAdicionaisGenericQuery("AR.TAXA<>'' AND AR.ARTOUDES=-1 AND AR.INACTIVO=0 ", "AR.CODIGO", 0, False)

            For Each Row As DataRow In dtTaxas.Rows

                Dim mTaxa As New SbsTaxaAdicional
                ' The returned SbsResult is not inspected. The copy writes its own Type and
                ' Message back into mTaxa, so a row that fails to copy still appears in the list,
                ' marked as an error.
                Dim mResRow As SbsResult = CopyTxAdicionalFromGCRowToEntity(Row, mTaxa)
                Result.Add(mTaxa)
            Next
        Catch ex As Exception
            Dim mTaxa As New SbsTaxaAdicional
            mTaxa.Type = EnumResultType.error
            mTaxa.Erro = ex.HResult
            mTaxa.Message = "TaxasAdicionaisGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then mTaxa.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mTaxa)
            gl_Log.WriteEntry(mTaxa.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    Public Function TaxasAdicionaisExGet() As List(Of SbsTaxaAdicionalEx)
        Dim Result As New List(Of SbsTaxaAdicionalEx)


        gl_Log.WriteEntry("TaxasAdicionaisExGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' The extended query passes True as the last argument. Its copy reads the *_DESCR and
            ' classification columns, which the plain copy never touches. This helper call and
            ' CopyTxAdicionalExFromGCRowToEntity are used together throughout.
            Dim dtTaxas As DataTable = SbsHlpDb.TxAdicionaisGenericQuery("AR.TAXA<>'' AND AR.ARTOUDES=-1 AND AR.INACTIVO=0 ", "AR.CODIGO", 0, True)

            For Each Row As DataRow In dtTaxas.Rows

                Dim mTaxa As New SbsTaxaAdicionalEx
                Dim mResRow As SbsResult = CopyTxAdicionalExFromGCRowToEntity(Row, mTaxa)
                Result.Add(mTaxa)
            Next
        Catch ex As Exception
            Dim mTaxa As New SbsTaxaAdicionalEx
            mTaxa.Type = EnumResultType.error
            mTaxa.Erro = ex.HResult
            mTaxa.Message = "TaxasAdicionaisExGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then mTaxa.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mTaxa)
            gl_Log.WriteEntry(mTaxa.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisExGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Retorna a taxa adicional pelo seu codigo
    ''' </summary>
    ''' <param name="codigo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TaxaAdicionalGet(ByVal codigo As String) As SbsTaxaAdicional
        Dim Result As SbsTaxaAdicional = Nothing

        gl_Log.WriteEntry("TaxaAdicionalGet INI  codigo=" & codigo, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' Looks up one tax by code with the same TAXA and ARTOUDES conditions as the list,
            ' ordered by code. Quotes in the code are doubled by SqlTexto.
            Dim dt As DataTable = SbsHlpDb.TxAdicionaisGenericQuery("AR.TAXA<>'' AND AR.ARTOUDES=-1 AND AR.CODIGO='" & SqlTexto(codigo) & "' ", "AR.CODIGO", 0, False)

            ' The entity is preset to the not-found error. If the query returns no rows, the loop
            ' never runs and that error is what the caller gets.
            Result = New SbsTaxaAdicional
            Result.Type = EnumResultType.error
            Result.Message = "Taxa Adicional não existe ou inactiva."

            ' Exit For means only the first matching row is copied. The copy replaces the preset
            ' Type and Message with success, or with its own error text.
            For Each Row As DataRow In dt.Rows
                Dim mResRow As SbsResult = CopyTxAdicionalFromGCRowToEntity(Row, Result)
                Exit For
            Next
        Catch ex As Exception
            Result = New SbsTaxaAdicional
            Result.Type = EnumResultType.error
            Result.Erro = ex.HResult
            Result.Message = "TaxaAdicionalGet Erro::  codigo=" & codigo & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
            gl_Log.WriteEntry(Result.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxaAdicionalGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsTaxaAdicional), Result), SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    Public Function TaxaAdicionalExGet(ByVal codigo As String) As SbsTaxaAdicionalEx
        Dim Result As SbsTaxaAdicionalEx = Nothing

        gl_Log.WriteEntry("TaxaAdicionalExGet INI  codigo=" & codigo, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' Same lookup as TaxaAdicionalGet, through the extended query, so the row includes the
            ' description columns read by the Ex copy.
            Dim dt As DataTable = SbsHlpDb.TxAdicionaisGenericQuery("AR.TAXA<>'' AND AR.ARTOUDES=-1 AND AR.CODIGO='" & SqlTexto(codigo) & "' ", "AR.CODIGO", 0, True)

            Result = New SbsTaxaAdicionalEx
            Result.Type = EnumResultType.error
            Result.Message = "Taxa Adicional não existe ou inactiva."

            ' As in the plain lookup, the preset error stays unless a row arrives. Only the first
            ' row is copied, and the Ex copy also sets Erro.
            For Each Row As DataRow In dt.Rows
                Dim mResRow As SbsResult = CopyTxAdicionalExFromGCRowToEntity(Row, Result)
                Exit For
            Next
        Catch ex As Exception
            Result = New SbsTaxaAdicionalEx
            Result.Type = EnumResultType.error
            Result.Erro = ex.HResult
            Result.Message = "TaxaAdicionalExGet Erro::  codigo=" & codigo & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
            gl_Log.WriteEntry(Result.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxaAdicionalExGet FIM " & SbsHlpDb.DataClassToString(GetType(SbsTaxaAdicional), Result), SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' retrona as taxas adicionais alteradas a partir de uma certa data
    ''' </summary>
    ''' <param name="desde"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TaxasAdicionaisAlteradasGet(ByVal desde As Date) As List(Of SbsTaxaAdicional)
        ' Returns active additional taxes filtered on AR.DBTS, ordered by code, with no row limit.
        ' Rows are copied into plain SbsTaxaAdicional entities, and a failed row stays in the list
        ' marked as an error.
        Dim Result As New List(Of SbsTaxaAdicional)


        gl_Log.WriteEntry("TaxasAdicionaisAlteradasGet INI  desde=" & desde.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            Dim lBusca As String = "AR.DBTS >= '" & Format(desde, "yyyyMMdd") & "' AND AR.TAXA<>'' AND AR.ARTOUDES=-1 AND AR.INACTIVO=0 "
            Dim dtTaxas As DataTable = SbsHlpDb.TxAdicionaisGenericQuery(lBusca, "AR.CODIGO", 0, False)

            For Each Row As DataRow In dtTaxas.Rows


                Dim mTaxa As New SbsTaxaAdicional
                Dim mResRow As SbsResult = CopyTxAdicionalFromGCRowToEntity(Row, mTaxa)
                Result.Add(mTaxa)
            Next
        Catch ex As Exception
            Dim mTaxa As New SbsTaxaAdicional
            mTaxa.Type = EnumResultType.error
            mTaxa.Erro = ex.HResult
            mTaxa.Message = "TaxasAdicionaisAlteradasGet Erro::  desde=" & desde.ToString & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then mTaxa.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mTaxa)
            gl_Log.WriteEntry(mTaxa.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisAlteradasGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    Public Function TaxasAdicionaisExAlteradasGet(ByVal desde As Date) As List(Of SbsTaxaAdicionalEx)
        Dim Result As New List(Of SbsTaxaAdicionalEx)


        gl_Log.WriteEntry("TaxasAdicionaisExAlteradasGet INI  desde=" & desde.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' In SQL Server, CONVERT with style 102 renders a value as yyyy.mm.dd text. Format
            ' with "yyyy.MM.dd" produces the same shape, so the string comparison orders by year,
            ' then month, then day. Taxes changed on the desde day itself are included by the >=.
            Dim lBusca As String = "CONVERT(VARCHAR(19),AR.DBTS,102) >= '" & Format(desde, "yyyy.MM.dd") & "' AND AR.TAXA<>'' AND AR.ARTOUDES=-1 AND AR.INACTIVO=0 "
            Dim dtTaxas As DataTable = SbsHlpDb.TxAdicionaisGenericQuery(lBusca, "AR.CODIGO", 0, True)

            For Each Row As DataRow In dtTaxas.Rows


                Dim mTaxa As New SbsTaxaAdicionalEx
                Dim mResRow As SbsResult = CopyTxAdicionalExFromGCRowToEntity(Row, mTaxa)
                Result.Add(mTaxa)
            Next
        Catch ex As Exception
            Dim mTaxa As New SbsTaxaAdicionalEx
            mTaxa.Type = EnumResultType.error
            mTaxa.Erro = ex.HResult
            mTaxa.Message = "TaxasAdicionaisExAlteradasGet Erro::  desde=" & desde.ToString & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then mTaxa.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mTaxa)
            gl_Log.WriteEntry(mTaxa.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisExAlteradasGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    'Excepções
    Public Function TaxasAdicionaisExcepcoesGet() As List(Of SbsTxAdicionalExcepcao)
        Dim Result As New List(Of SbsTxAdicionalExcepcao)


        gl_Log.WriteEntry("TaxasAdicionaisExcepcoesGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' An empty filter returns every exception row, ordered by group, family, subfamily and
            ' article. This is the same table the cascade in TaxasAdicionaisArtigoGet searches
            ' stage by stage.
            Dim dtExcep As DataTable = SbsHlpDb.TxAdicionaisExcepcoesGenericQuery("", "GRUPO,FAMILIA,SUBFAM,ARTIGO", 0)

            For Each Row As DataRow In dtExcep.Rows

                Dim mExcep As New SbsTxAdicionalExcepcao
                ' The return value is ignored. The copy records its outcome in mExcep's Type,
                ' Message and Erro itself.
                Dim mResRow As SbsResult = CopyExcepcaoTxAdicionalFromGCToEntity(Row, mExcep)
                Result.Add(mExcep)
            Next
        Catch ex As Exception
            Dim mExcep As New SbsTxAdicionalExcepcao
            mExcep.Type = EnumResultType.error
            mExcep.Erro = ex.HResult
            mExcep.Message = "TaxasAdicionaisExcepcoesGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then mExcep.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mExcep)
            gl_Log.WriteEntry(mExcep.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisExcepcoesGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    'Categorias
    Public Function TaxasAdicionaisNiveisGet() As List(Of SbsTxAdicionalNivel)
        Dim Result As New List(Of SbsTxAdicionalNivel)


        gl_Log.WriteEntry("TaxasAdicionaisNiveisGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' Returns every level ordered by CODIGO. Fields are read directly with NotNull, so
            ' null columns become "" rather than causing an error.
            Dim dt As DataTable = SbsHlpDb.TxAdicionaisNiveisGenericQuery("", "CODIGO", 0)

            For Each Row As DataRow In dt.Rows

                Dim mData As New SbsTxAdicionalNivel
                mData.Codigo = SbsHlpDb.NotNull(Row("CODIGO"), "")
                mData.Descricao = SbsHlpDb.NotNull(Row("DESCRICA"), "")
                Result.Add(mData)
            Next
        Catch ex As Exception
            Dim mKey As New SbsTxAdicionalNivel
            mKey.Type = EnumResultType.error
            mKey.Erro = ex.HResult
            mKey.Message = "TaxasAdicionaisNiveisGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then mKey.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mKey)
            gl_Log.WriteEntry(mKey.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisNiveisGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    Public Function TaxasAdicionaisTiposGet() As List(Of SbsTxAdicionalTipo)
        Dim Result As New List(Of SbsTxAdicionalTipo)


        gl_Log.WriteEntry("TaxasAdicionaisTiposGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' Same scheme as the levels. TIPOECO is read as a number into Classificacao, with 0
            ' when null.
            Dim dt As DataTable = SbsHlpDb.TxAdicionaisTiposGenericQuery("", "CODIGO", 0)

            For Each Row As DataRow In dt.Rows

                Dim mData As New SbsTxAdicionalTipo
                mData.Codigo = SbsHlpDb.NotNull(Row("CODIGO"), "")
                mData.Descricao = SbsHlpDb.NotNull(Row("DESCRICA"), "")
                mData.Classificacao = SbsHlpDb.NotNull(Row("TIPOECO"), 0)

                Result.Add(mData)
            Next
        Catch ex As Exception
            Dim mKey As New SbsTxAdicionalTipo
            mKey.Type = EnumResultType.error
            mKey.Erro = ex.HResult
            mKey.Message = "TaxasAdicionaisTiposGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then mKey.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mKey)
            gl_Log.WriteEntry(mKey.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisTiposGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    Public Function TaxasAdicionaisCategoriasGet() As List(Of SbsTxAdicionalCategoria)
        Dim Result As New List(Of SbsTxAdicionalCategoria)


        gl_Log.WriteEntry("TaxasAdicionaisCategoriasGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' Ordering by ECOTAXA then CODIGO groups the categories of each tax type together.
            ' TaxasAdicionaisCategoriasDaTaxaGet returns one such group.
            Dim dt As DataTable = SbsHlpDb.TxAdicionaisCategoriasGenericQuery("", "ECOTAXA, CODIGO", 0)

            For Each Row As DataRow In dt.Rows

                Dim mData As New SbsTxAdicionalCategoria
                mData.Categoria = SbsHlpDb.NotNull(Row("CODIGO"), "")
                mData.Descricao = SbsHlpDb.NotNull(Row("DESCRICA"), "")
                mData.TipoTaxa = SbsHlpDb.NotNull(Row("ECOTAXA"), "")

                Result.Add(mData)
            Next
        Catch ex As Exception
            Dim mKey As New SbsTxAdicionalCategoria
            mKey.Type = EnumResultType.error
            mKey.Erro = ex.HResult
            mKey.Message = "TaxasAdicionaisTiposGet Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then mKey.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mKey)
            gl_Log.WriteEntry(mKey.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisCategoriasGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    Public Function TaxasAdicionaisCategoriasDaTaxaGet(ByVal taxa As String) As List(Of SbsTxAdicionalCategoria)
        Dim Result As New List(Of SbsTxAdicionalCategoria)

        gl_Log.WriteEntry("TaxasAdicionaisCategoriasDaTaxaGet INI  taxa=" & taxa, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Try
            ' Filters on ECOTAXA equal to the given tax, with quotes doubled, and orders by
            ' CODIGO. An unknown tax returns an empty list and not an error item.
            Dim dtRet As DataTable = SbsHlpDb.TxAdicionaisCategoriasGenericQuery("ECOTAXA='" & SqlTexto(taxa) & "' ", "CODIGO", 0)
            For Each Row As DataRow In dtRet.Rows

                Dim mCateg As New SbsTxAdicionalCategoria
                mCateg.Categoria = SbsHlpDb.NotNull(Row("CODIGO"), "")
                mCateg.Descricao = SbsHlpDb.NotNull(Row("DESCRICA"), "")
                mCateg.TipoTaxa = SbsHlpDb.NotNull(Row("ECOTAXA"), "")

                Result.Add(mCateg)
            Next
        Catch ex As Exception
            Dim mCateg As New SbsTxAdicionalCategoria
            mCateg.Type = EnumResultType.error
            mCateg.Erro = ex.HResult
            mCateg.Message = "TaxasAdicionaisCategoriasDaTaxaGet Erro::  taxa=" & taxa & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then mCateg.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mCateg)
            gl_Log.WriteEntry(mCateg.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("TaxasAdicionaisCategoriasDaTaxaGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function
#End Region

#Region "Artigos com dependentes"

    ''' <summary>
    ''' Retorna a lista de artigos que tem artigos dependentes (ou seja artigos de que dependem) com ralvoVik = -1   indicando se são vendaiveis On Line
    ''' </summary>
    ''' <param name="DesdeExclusive">Codigo a partir do qual os clientes serão retornados (não inclui este codigo. Deixar em branco para selecionar a partir do primeiro </param>
    ''' <param name="MaxElementos">Numero de elementos a ler deste o elemento indicado acima</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigosComDependentesGet(ByVal DesdeExclusive As String, ByVal MaxElementos As Integer) As List(Of SbsArtigo)
        ' Same paging and error scheme as ArtigosGet, ordered by A.CODIGO, so a batch can be
        ' continued from its last code.
        Dim Result As New List(Of SbsArtigo)
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntry("ArtigosComDependentesGet INI  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try
            ' Selects rows with an empty CODREF and both TMHOR and TMVER non-empty, excluding
            ' ARTOUDES -1. The > '' test is how the filter means "not empty" for these text
            ' columns.
            lBusca = "A.CODIGO>'" & SqlTexto(DesdeExclusive) & "' AND A.CODREF='' AND A.TMHOR>'' AND A.TMVER >'' AND ARTOUDES<>-1 "

            Dim dtArt As DataTable = Nothing
            Select Case mServiceClient
                Case cServClientEldara
                    dtArt = SbsHlpDb.ArtigosGenericQueryVelvano(lBusca, "A.CODIGO", MaxElementos, gl_Settings.DocEncArmazem)
                Case Else
                    dtArt = SbsHlpDb.ArtigosGenericQuery(lBusca, "A.CODIGO", MaxElementos, SbsHlpDb.Atributos.WebAtributos)
            End Select


            For Each Row As DataRow In dtArt.Rows
                Dim mArt As New SbsArtigo
                Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(Row, mArt)
                If mRes.Type <> EnumResultType.success Then
                    mArt.Type = EnumResultType.error
                    mArt.Erro = mRes.Erro
                    mArt.Message = "ArtigosComDependentes Erro:: Erro na leitura." & vbCrLf & mRes.Message
                End If

                Result.Add(mArt)
            Next
        Catch ex As Exception
            Dim mArt As New SbsArtigo
            mArt.Type = EnumResultType.error
            mArt.Message = "ArtigosComDependentesGet Erro::  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString & vbCrLf & ex.Message
            mArt.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntryEx(mArt.Message, SbsLogger.LogEntryType.EntryError, 1, True)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("ArtigosComDependentesGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Retorna a lista de artigos que não tem NEM artigos dependentes (ou seja artigos dos quais dependem) NEM estes artigos dependem de outros com ralvoVik = -1   indicando se são vendaveis On Line
    ''' </summary>
    ''' <param name="DesdeExclusive">Codigo a partir do qual os clientes serão retornados (não inclui este codigo. Deixar em branco para selecionar a partir do primeiro </param>
    ''' <param name="MaxElementos">Numero de elementos a ler deste o elemento indicado acima</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigosSemDependentesNemDependentesGet(ByVal DesdeExclusive As String, ByVal MaxElementos As Integer) As List(Of SbsArtigo)
        Dim Result As New List(Of SbsArtigo)
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntry("ArtigosSemDependentesNemDependentesGet INI  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try
            ' The complement in the measure columns: CODREF, TMHOR and TMVER all empty. An article
            ' with only one of the two measure types set is returned by neither this method nor
            ' ArtigosComDependentesGet.
            lBusca = "A.CODIGO>'" & SqlTexto(DesdeExclusive) & "' AND A.CODREF='' AND A.TMHOR='' AND A.TMVER ='' AND ARTOUDES<>-1 "

            Dim dtArt As DataTable = Nothing
            Select Case mServiceClient
                Case cServClientEldara
                    dtArt = SbsHlpDb.ArtigosGenericQueryVelvano(lBusca, "A.CODIGO", MaxElementos, gl_Settings.DocEncArmazem)
                Case Else
                    dtArt = SbsHlpDb.ArtigosGenericQuery(lBusca, "A.CODIGO", MaxElementos, SbsHlpDb.Atributos.WebAtributos)
            End Select

            For Each Row As DataRow In dtArt.Rows
                Dim mArt As New SbsArtigo
                Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(Row, mArt)
                If mRes.Type <> EnumResultType.success Then
                    mArt.Type = EnumResultType.error
                    mArt.Erro = mRes.Erro
                    mArt.Message = "ArtigosSemDependentesNemDependentesGet Erro:: Erro na leitura." & vbCrLf & mRes.Message
                End If

                Result.Add(mArt)
            Next
        Catch ex As Exception
            Dim mArt As New SbsArtigo
            mArt.Type = EnumResultType.error
            mArt.Message = "ArtigosSemDependentesNemDependentesGet Erro::  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString & vbCrLf & ex.Message
            mArt.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntryEx(mArt.Message, SbsLogger.LogEntryType.EntryError, 1, True)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("ArtigosSemDependentesNemDependentesGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Retorna a lista de artigos associados a uma determinada referencia
    ''' </summary>
    ''' <param name="Referencia">A referencia a pesquisar</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigosDependentesGet(ByVal Referencia As String) As List(Of SbsArtigo)
        Dim Result As New List(Of SbsArtigo)
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntry("ArtigosDependentesGet INI  Referencia=" & Referencia, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try
            ' No paging and no limit: every row whose CODREF equals Referencia is returned,
            ' ordered by code, except those with ARTOUDES -1.
            lBusca = "A.CODREF='" & SqlTexto(Referencia) & "'  AND ARTOUDES<>-1 "
            Dim dtArt As DataTable = Nothing
            Select Case mServiceClient
                Case cServClientEldara
                    dtArt = SbsHlpDb.ArtigosGenericQueryVelvano(lBusca, "A.CODIGO", 0, gl_Settings.DocEncArmazem)
                Case Else
                    dtArt = SbsHlpDb.ArtigosGenericQuery(lBusca, "A.CODIGO", 0, SbsHlpDb.Atributos.WebAtributos)
            End Select

            For Each Row As DataRow In dtArt.Rows
                Dim mArt As New SbsArtigo
                Dim mRes As SbsResult = CopyArtigoFromGCRowToEntity(Row, mArt)
                If mRes.Type <> EnumResultType.success Then
                    mArt.Type = EnumResultType.error
                    mArt.Erro = mRes.Erro
                    mArt.Message = "ArtigosDependentesGet Erro:: Erro na leitura." & vbCrLf & mRes.Message
                End If

                Result.Add(mArt)
            Next
        Catch ex As Exception
            Dim mArt As New SbsArtigo
            mArt.Type = EnumResultType.error
            mArt.Message = "ArtigosDependentesGet Erro::  Referencia=" & vbCrLf & ex.Message
            mArt.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntryEx(mArt.Message, SbsLogger.LogEntryType.EntryError, 1, True)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("ArtigosDependentesGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Retorna a lista de Tipos de medida
    ''' </summary>
    ''' <param name="DesdeExclusive">TipoMedida a partir do qual os tipos de medida serão retornados (não inclui este tipo. Deixar em branco para selecionar a partir do primeiro </param>
    ''' <param name="MaxElementos">Numero de elementos a ler deste o elemento indicado acima</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigosTiposMedidasGet(ByVal DesdeExclusive As String, ByVal MaxElementos As Integer) As List(Of SbsArtigoTiposMedida)
        Dim Result As New List(Of SbsArtigoTiposMedida)
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntry("ArtigosTiposMedidasGet INI  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try
            lBusca = "CODTIPOM >'" & SqlTexto(DesdeExclusive) & "'  "

            ' The filter is on CODTIPOM alone while rows are ordered by CODTIPOM then CODMED.
            ' Passing a type as DesdeExclusive therefore excludes every CODMED row of that type,
            ' not only up to a given measure.
            Dim dt As DataTable = SbsHlpDb.ArtigosTiposMedidasGenericQuery("CODTIPOM >'" & SqlTexto(DesdeExclusive) & "'  ", "CODTIPOM, CODMED", MaxElementos)

            For Each Row As DataRow In dt.Rows
                Dim mItem As New SbsArtigoTiposMedida

                ' DataRow values are converted with ToString. DBNull becomes "" and there is no
                ' per-row copy result, so a missing column ends the list with one error item.
                mItem.CodTipoMedida = Row("CODTIPOM").ToString
                mItem.CodMedida = Row("CODMED").ToString
                mItem.Descricao = Row("DESCRICA").ToString

                Result.Add(mItem)
            Next
        Catch ex As Exception
            Dim mArt As New SbsArtigoTiposMedida
            mArt.Type = EnumResultType.error
            mArt.Message = "ArtigosTiposMedidasGet Erro::  DesdeExclusive=" & DesdeExclusive & " MaxElementos=" & MaxElementos.ToString & vbCrLf & ex.Message
            mArt.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("ArtigosTiposMedidasGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' A partir do codigo de uma referencia o metodo devolve a lista de todos os artigos associados e o tamanho vertical e horizontal do mesmo
    ''' </summary>
    ''' <param name="Referencia"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigosDaReferenciaGet(ByVal Referencia As String) As List(Of SbsArtigoMedidas)
        Dim Result As New List(Of SbsArtigoMedidas)
        Dim lBusca As String = String.Empty

        gl_Log.WriteEntry("ArtigosDaReferenciaGet INI  Referencia=" & Referencia, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)

        Try

            ' The helper receives Referencia unchanged. Each row maps to code, the horizontal and
            ' vertical measure codes and types, and NOME as the description.
            Dim dt As DataTable = SbsHlpDb.ArtigosArtigosDaReferencia(Referencia)

            For Each Row As DataRow In dt.Rows
                Dim mItem As New SbsArtigoMedidas

                mItem.Codigo = Row("CODIGO").ToString
                mItem.CodMedidaHor = Row("MEDHOR").ToString
                mItem.CodMedidaVer = Row("MEDVERT").ToString
                mItem.TipoMedidaHor = Row("TMHOR").ToString
                mItem.TipoMedidaVer = Row("TMVER").ToString
                mItem.Descricao = Row("NOME").ToString

                Result.Add(mItem)
            Next
        Catch ex As Exception
            Dim mArt As New SbsArtigoMedidas
            mArt.Type = EnumResultType.error
            mArt.Message = "ArtigosDaReferenciaGet Erro::  Referencia=" & Referencia & vbCrLf & ex.Message
            mArt.Erro = ex.HResult
            If Not IsNothing(ex.InnerException) Then mArt.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mArt)
            gl_Log.WriteEntry(mArt.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("ArtigosDaReferenciaGet FIM  Numelem returned " & Result.Count.ToString, SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' A partir das datas que a instalação consumidora definir devolve as 'Encomendas' de artigos a fabricar e planeados para estar prontas para a data indicada
    ''' </summary>
    ''' <param name="DataInicial"></param>
    ''' <param name="DataFinal"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ArtigosParaFabricoGet(ByVal DataInicial As String, ByVal DataFinal As String) As List(Of SbsDocumentoParaFabrico)
        Dim Result As New List(Of SbsDocumentoParaFabrico)
        Dim lHeader As SbsDocumentoParaFabrico = Nothing
        Dim lData As String = String.Empty

        gl_Log.WriteEntry("ArtigosParaFabricoGet INI ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)


        Try


            ' Rows are grouped into orders by control break: a new header starts whenever
            ' ENCOMENDA differs from the previous row. "-1" as the first previous value makes the
            ' first row open a header. For example, rows A, A, B give two headers, and the first
            ' one holds two lines.
            Dim lEncomendaAnt As String = "-1"
            Dim lEncomenda As String = String.Empty

            Dim lTipoLinha As Integer
            Dim dtEnc As DataTable = SbsHlpDb.ArtigosParaFabrico(DataInicial, DataFinal)

            For Each Row As DataRow In dtEnc.Rows
                lEncomenda = SbsHlpDb.NotNull(Row("ENCOMENDA"), "")
                'picamos table, e, se mudou de encomenda cria um header.
                If lEncomenda <> lEncomendaAnt Then
                    ' The grouping assumes all rows of one order arrive next to each other. If an
                    ' order's rows were interleaved with another's, it would appear as more than
                    ' one header.
                    lEncomendaAnt = lEncomenda
                    lHeader = New SbsDocumentoParaFabrico

                    lHeader.DocHeader.Cliente = SbsHlpDb.NotNull(Row("CODCLIENTE"), "")
                    lData = SbsHlpDb.NotNull(Row("ENCDATAALTERACAO"), "")
                    ' An empty date stays empty. Otherwise CDate parses the stored text with the
                    ' current culture and the value is rewritten as dd-MM-yyyy. Text CDate cannot
                    ' parse throws, which ends the loop with an error document.
                    lHeader.DocHeader.DataAlteracao = If(lData = "", "", Format(CDate(lData), "dd-MM-yyyy"))
                    lData = SbsHlpDb.NotNull(Row("ENCDATACRIACAO"), "")
                    lHeader.DocHeader.DataCriacao = If(lData = "", "", Format(CDate(lData), "dd-MM-yyyy"))
                    lData = SbsHlpDb.NotNull(Row("ENCDATA"), "")
                    lHeader.DocHeader.DataEncomenda = If(lData = "", "", Format(CDate(lData), "dd-MM-yyyy"))
                    lHeader.DocHeader.NumeroEncomenda = SbsHlpDb.NotNull(Row("ENCOMENDA"), "")
                    lHeader.DocHeader.RefCliente = SbsHlpDb.NotNull(Row("ENCREFCLIENTE"), "")
                    lHeader.DocHeader.TipoEncomenda = SbsHlpDb.NotNull(Row("TIPOENCOMENDA"), 0)
                    lTipoLinha = SbsHlpDb.NotNull(Row("ENCANULADA"), 0)
                    ' ENCANULADA is read as an integer, and any negative value marks the order as
                    ' cancelled. Both 0 and a null column leave it not cancelled.
                    lHeader.DocHeader.Anulado = lTipoLinha < 0
                    Result.Add(lHeader)
                End If

                Dim lLine As New SbsArtigosFabricoLine

                lData = SbsHlpDb.NotNull(Row("DATAPREVENTREGA"), "")
                lLine.DataEntrega = If(lData = "", "", Format(CDate(lData), "dd-MM-yyyy"))
                lLine.NumeroLinha = SbsHlpDb.NotNull(Row("NUMLINHA"), 0)
                lLine.PrVendaUn = SbsHlpDb.NotNull(Row("PRUNIT"), 0)
                lLine.Quantidade = SbsHlpDb.NotNull(Row("QTAFABRICAR"), 0)
                lLine.Variante = SbsHlpDb.NotNull(Row("ARTIGO"), "")

                ' The line is added to the header most recently created. Because the first row
                ' always creates one, lHeader is set by the time any line is added.
                lHeader.DocLines.Add(lLine)
            Next

        Catch ex As Exception
            ' Headers already built stay in the result, and this error document is appended after
            ' them. A caller must check Type on each document.
            Dim mDoc As New SbsDocumentoParaFabrico
            mDoc.Type = EnumResultType.error
            mDoc.Erro = ex.HResult
            mDoc.Message = "ArtigosParaFabricoGet Erro:: " & vbCrLf & ex.Message
            If Not IsNothing(ex.InnerException) Then mDoc.Message += vbCrLf & ex.InnerException.Message
            Result.Add(mDoc)
            gl_Log.WriteEntry(mDoc.Message, SbsLogger.LogEntryType.EntryError)
        Finally
        End Try

        gl_Log.WriteEntry("ArtigosParaFabricoGet FIM ", SbsLogger.LogEntryType.EntryInformation, gl_Settings.LogTipoArtigos = WsSettings.EnumTipoLog.EmDebug)
        Return Result
    End Function

    ''' <summary>
    ''' Preenche os dados de uma instância do tipo SbsArtigo com a informação vinda de uma linha da tabela de artigos da GC
    ''' Importante! caso se acrescentem campos à classe SbsArtigo esta rotina deve ser actualizada!
    ''' </summary>
    ''' <param name="row">A data row que vem da base de dados. Usada como source da copia</param>
    ''' <param name="Art">A target da copia</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CopyArtigoFromGCRowToEntity(ByVal row As System.Data.DataRow, ByVal Art As SbsArtigo) As SbsResult
        ' Maps one article row into Art field by field. Every column named here must be in the
        ' select list of both ArtigosGenericQuery and ArtigosGenericQueryVelvano. A missing column
        ' makes the DataRow indexer throw ArgumentException, which turns the whole row into an
        ' error for each caller.
        Dim Result As New SbsResult
        Try
            Art.ArtigoSubstituto = SbsHlpDb.NotNull(row("ARTIGOSUBSTITUTO"), "")
            Art.Codigo = SbsHlpDb.NotNull(row("CODIGO"), "")
            Art.ControlaStocks = SbsHlpDb.NotNull(row("CONTROLASTOCKS"), 0)
            ' DirectCast needs the DBTS value to be a byte array. Any other type throws
            ' InvalidCastException, which is caught below. This is the same byte array that the
            ' incremental feeds expect back as desde.
            Art.DataUltAlteracao = DirectCast(SbsHlpDb.NotNull(row("DBTS"), ""), Byte())
            ' The descriptor, inactive and web flags treat any non-zero value as True. For
            ' example, -1 and 1 both give True, and null, via the default 0, gives False.
            Art.Descritor = IIf(SbsHlpDb.NotNull(row("DESCRITOR"), 0) <> 0, True, False)
            Art.EncomendaMinima = SbsHlpDb.NotNull(row("ENCOMENDAMINIMA"), 0)
            Art.Erro = 0
            Art.Familia = SbsHlpDb.NotNull(row("FAMILIA"), "")
            Art.Inactivo = IIf(SbsHlpDb.NotNull(row("INACTIVO"), 0) <> 0, True, False)
            Art.Iva = SbsHlpDb.NotNull(row("IVA"), 0)
            Art.Message = ""
            Art.Nome = SbsHlpDb.NotNull(row("NOME"), "")
            Art.Observacoes = SbsHlpDb.NotNull(row("OBSERVACOES"), "")
            Art.PesoBruto = SbsHlpDb.NotNull(row("PESOBRUTO"), 0)
            Art.PesoLiquido = SbsHlpDb.NotNull(row("PESOLIQUIDO"), 0)
            Art.Pvp1ComIva = SbsHlpDb.NotNull(row("PVP1COMIVA"), 0)
            Art.Pvp1SemIva = SbsHlpDb.NotNull(row("PVP1SEMIVA"), 0)
            Art.Pvp2ComIva = SbsHlpDb.NotNull(row("PVP2COMIVA"), 0)
            Art.Pvp2SemIva = SbsHlpDb.NotNull(row("PVP2SEMIVA"), 0)
            Art.Pvp3ComIva = SbsHlpDb.NotNull(row("PVP3COMIVA"), 0)
            Art.Pvp3SemIva = SbsHlpDb.NotNull(row("PVP3SEMIVA"), 0)
            Art.StockDisponivel = SbsHlpDb.NotNull(row("STOCKDISPONIVEL"), 0)
            Art.TotalEncCliente = SbsHlpDb.NotNull(row("TOTALENCCLI"), 0)
            Art.TotalEncFornecedor = SbsHlpDb.NotNull(row("TOTALENCFORN"), 0)
            ' Type is set to success partway through the copy. If a later column throws, Art keeps
            ' success while the returned result says error, which is why every caller overwrites
            ' Art.Type when the result is not success.
            Art.Type = EnumResultType.success
            Art.UltimoPrCompra = SbsHlpDb.NotNull(row("ULTPRCOM"), 0)
            Art.UnidadeBase = SbsHlpDb.NotNull(row("UNIDADEBASE"), "")
            Art.UnidadeEmbalagem = SbsHlpDb.NotNull(row("UNIDADEEMBALAGEM"), "")
            Art.Volume = SbsHlpDb.NotNull(row("VOLUME"), 0)

            Art.MedidaHorizontal = SbsHlpDb.NotNull(row("MEDHOR"), "")
            Art.MedidaVertical = SbsHlpDb.NotNull(row("MEDVERT"), "")
            Art.TipoMedidaHorizontal = SbsHlpDb.NotNull(row("TMHOR"), "")
            Art.TipoMedidaVertical = SbsHlpDb.NotNull(row("TMVER"), "")
            Art.CodigoReferencia = SbsHlpDb.NotNull(row("CODREF"), "")

            Art.BlocoNotas = SbsHlpDb.NotNull(row("BLOCONOTAS"), "")

            Art.WebEnable = IIf(SbsHlpDb.NotNull(row("WEB"), 0) <> 0, True, False)
        Catch ex As Exception
            ' Only the returned SbsResult records the failure. Fields assigned before the
            ' exception stay on the entity, and Art.Message is left as it was.
            Result.Type = EnumResultType.error
            Result.Erro = ex.HResult
            Result.Message = "CopyArtigoFromGCRowToEntity Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Preenche os dados de uma instância do tipo SbsFamilia com a informação vinda de uma linha da tabela de artigos da GC
    ''' Importante! caso se acrescentem campos à classe SbsFamilia esta rotina deve ser actualizada!
    ''' </summary>
    ''' <param name="row">A data row que vem da base de dados. Usada como source da copia</param>
    ''' <param name="Fam">A target da copia</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CopyFamiliaFromGCRowToEntity(ByVal row As System.Data.DataRow, ByVal Fam As SbsFamilia) As SbsResult
        ' Maps one family row: COD, DESCR, GRUPO and DBTS. Type is set to success only after all
        ' four fields are read, so a failure leaves Fam.Type as it was before the call.
        Dim Result As New SbsResult
        Try

            Fam.Codigo = SbsHlpDb.NotNull(row("COD"), "")
            Fam.Nome = SbsHlpDb.NotNull(row("DESCR"), "")
            Fam.Grupo = SbsHlpDb.NotNull(row("GRUPO"), "")
            Fam.DataUltAlteracao = DirectCast(SbsHlpDb.NotNull(row("DBTS"), ""), Byte())

            Fam.Erro = 0
            Fam.Message = ""
            Fam.Type = EnumResultType.success
        Catch ex As Exception
            Result.Type = EnumResultType.error
            Result.Erro = ex.HResult
            Result.Message = "CopyFamiliaFromGCRowToEntity Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Preenche uma instância da classe SbsTaxaAdicional vinda de uma row da base de dados
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CopyTxAdicionalFromGCRowToEntity(ByVal row As System.Data.DataRow, ByVal item As SbsTaxaAdicional) As SbsResult
        ' Maps a tax row into a SbsTaxaAdicional. The two Boolean flags are True for any non-zero
        ' value. Unlike the article copy, it records its own outcome on the item after the Try, so
        ' callers can ignore the returned result.
        Dim Result As New SbsResult

        Try
            item.Codigo = SbsHlpDb.NotNull(row("CODIGO"), "")
            item.Nome = SbsHlpDb.NotNull(row("NOME"), "")
            item.Grupo = SbsHlpDb.NotNull(row("GRUPO"), "")
            item.Familia = SbsHlpDb.NotNull(row("FAMILIA"), "")
            item.SubFamilia = SbsHlpDb.NotNull(row("SUBFAMIL"), "")
            item.Mercado = SbsHlpDb.NotNull(row("MERCADO"), 0)
            item.Areas = SbsHlpDb.NotNull(row("AREAS"), 0)
            item.UsaPesoLiquido = IIf(SbsHlpDb.NotNull(row("USAPESOLIQUIDO"), 0) = 0, False, True)
            item.ImprimeNoDoc = IIf(SbsHlpDb.NotNull(row("IMPRIMENODOC"), 0) = 0, False, True)
            item.TipoTaxa = SbsHlpDb.NotNull(row("TIPODETAXA"), 0)
            item.Categoria = SbsHlpDb.NotNull(row("CATEGORIA"), "")
            item.Nivel = SbsHlpDb.NotNull(row("NIVEL"), "")
            item.TipoCalculo = SbsHlpDb.NotNull(row("TIPODECALCULO"), 0)
            item.MetodoCalculo = SbsHlpDb.NotNull(row("METODODECALCULO"), 0)
            item.Incidencia = SbsHlpDb.NotNull(row("INCIDENCIA"), 0)
            item.ValorQuilosOuLitros = SbsHlpDb.NotNull(row("VALORKGOULT"), 0)
            item.PesoOuVolumeLIquido = SbsHlpDb.NotNull(row("PESOOUVOLLIQUIDO"), 0)
            item.ValorUnitario = SbsHlpDb.NotNull(row("VALORUNITARIO"), 0)
            item.PercentagemValor = SbsHlpDb.NotNull(row("PERCENTVALOR"), 0)
            item.TipoDeIVA = SbsHlpDb.NotNull(row("REGIMEIVA"), 0)
            item.TaxaDeIVA = SbsHlpDb.NotNull(row("TAXAIVA"), 0)
            item.TipoDeBem = SbsHlpDb.NotNull(row("TIPODEBEM"), 0)
            item.GrupoContabVendas = SbsHlpDb.NotNull(row("GRUPCONTABVENDAS"), "")
            item.GrupoContabCompras = SbsHlpDb.NotNull(row("GRUPCONTABCOMPRAS"), "")

            item.Message = ""
            item.Type = EnumResultType.success
        Catch ex As Exception
            Result.Type = EnumResultType.error
            Result.Erro = ex.HResult
            Result.Message = "CopyTxAdicionalFromGCRowToEntity Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
        End Try
        ' This runs whether or not the copy failed. On success it restores an empty message and
        ' success. On failure it puts the error text and Type on the item, while Erro stays unset
        ' on this non-extended entity.
        item.Message = Result.Message
        item.Type = Result.Type
        Return Result
    End Function

    ''' <summary>
    ''' Same column mapping as CopyTxAdicionalFromGCRowToEntity, followed by the description and
    ''' classification columns. It copies Type, Message and Erro back to the item, so the item alone
    ''' tells whether the row was read.
    ''' </summary>
    Private Function CopyTxAdicionalExFromGCRowToEntity(ByVal row As System.Data.DataRow, ByVal item As SbsTaxaAdicionalEx) As SbsResult
        Dim Result As New SbsResult

        Try
            item.Codigo = SbsHlpDb.NotNull(row("CODIGO"), "")
            item.Nome = SbsHlpDb.NotNull(row("NOME"), "")
            item.Grupo = SbsHlpDb.NotNull(row("GRUPO"), "")
            item.Familia = SbsHlpDb.NotNull(row("FAMILIA"), "")
            item.SubFamilia = SbsHlpDb.NotNull(row("SUBFAMIL"), "")
            item.Mercado = SbsHlpDb.NotNull(row("MERCADO"), 0)
            item.Areas = SbsHlpDb.NotNull(row("AREAS"), 0)
            item.UsaPesoLiquido = IIf(SbsHlpDb.NotNull(row("USAPESOLIQUIDO"), 0) = 0, False, True)
            item.ImprimeNoDoc = IIf(SbsHlpDb.NotNull(row("IMPRIMENODOC"), 0) = 0, False, True)
            item.TipoTaxa = SbsHlpDb.NotNull(row("TIPODETAXA"), 0)
            item.Categoria = SbsHlpDb.NotNull(row("CATEGORIA"), "")
            item.Nivel = SbsHlpDb.NotNull(row("NIVEL"), "")
            item.TipoCalculo = SbsHlpDb.NotNull(row("TIPODECALCULO"), 0)
            item.MetodoCalculo = SbsHlpDb.NotNull(row("METODODECALCULO"), 0)
            item.Incidencia = SbsHlpDb.NotNull(row("INCIDENCIA"), 0)
            item.ValorQuilosOuLitros = SbsHlpDb.NotNull(row("VALORKGOULT"), 0)
            item.PesoOuVolumeLIquido = SbsHlpDb.NotNull(row("PESOOUVOLLIQUIDO"), 0)
            item.ValorUnitario = SbsHlpDb.NotNull(row("VALORUNITARIO"), 0)
            item.PercentagemValor = SbsHlpDb.NotNull(row("PERCENTVALOR"), 0)
            item.TipoDeIVA = SbsHlpDb.NotNull(row("REGIMEIVA"), 0)
            item.TaxaDeIVA = SbsHlpDb.NotNull(row("TAXAIVA"), 0)
            item.TipoDeBem = SbsHlpDb.NotNull(row("TIPODEBEM"), 0)
            item.GrupoContabVendas = SbsHlpDb.NotNull(row("GRUPCONTABVENDAS"), "")
            item.GrupoContabCompras = SbsHlpDb.NotNull(row("GRUPCONTABCOMPRAS"), "")

            item.Message = ""
            item.Type = EnumResultType.success

            'campos adicioanis para as tabelas novas
            item.GrupoNome = SbsHlpDb.NotNull(row("GRUPO_DESCR"), "")
            item.FamiliaNome = SbsHlpDb.NotNull(row("FAMILIA_DESCR"), "")
            item.SubFamiliaNome = SbsHlpDb.NotNull(row("SUBFAMIL_DESCR"), "")
            item.MercadoNome = SbsHlpDb.NotNull(row("MERCADO_DESCR"), "")
            item.AreaNome = SbsHlpDb.NotNull(row("AREAS_DESCR"), "")
            item.TipoTaxaNome = SbsHlpDb.NotNull(row("TIPODETAXA_DESCR"), "")
            item.TipoTaxaNome = SbsHlpDb.NotNull(row("TIPODETAXA_DESCR"), "")
            item.ClassificacaoTipoTx = SbsHlpDb.NotNull(row("TIPOTXCLASSIFICACAO"), 0)
            item.ClassificacaoTipoTxNome = SbsHlpDb.NotNull(row("TPTXCLASSIFICACAO_DESCR"), "")
            item.CategoriaNome = SbsHlpDb.NotNull(row("CATEGORIA_DESCR"), "")

            item.NivelNome = SbsHlpDb.NotNull(row("NIVEL_DESCR"), "")

        Catch ex As Exception
            Result.Type = EnumResultType.error
            Result.Erro = ex.HResult
            Result.Message = "CopyTxAdicionalExFromGCRowToEntity Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
        End Try
        item.Message = Result.Message
        item.Type = Result.Type
        item.Erro = Result.Erro
        Return Result
    End Function

    ''' <summary>
    ''' Preenche uma instância da classe SbsTxAdicionalExcepcao visa uma row da base de dados
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CopyExcepcaoTxAdicionalFromGCToEntity(ByVal row As System.Data.DataRow, ByVal item As SbsTxAdicionalExcepcao) As SbsResult
        ' Maps one exception row: the four scope columns with '*' as wildcard, the tax code in
        ' ECOVALOR, the quantity, and the exclusion flag, which is True for any non-zero NINCDECL.
        ' The outcome is written back to the item.
        Dim Result As New SbsResult

        Try
            item.Grupo = SbsHlpDb.NotNull(row("GRUPO"), "")
            item.Familia = SbsHlpDb.NotNull(row("FAMILIA"), "")
            item.SubFamilia = SbsHlpDb.NotNull(row("SUBFAM"), "")
            item.Artigo = SbsHlpDb.NotNull(row("ARTIGO"), "")
            item.Taxa = SbsHlpDb.NotNull(row("ECOVALOR"), "")
            ' QTDEXCEP is read with "" as its null default. A null quantity therefore reaches
            ' Quantidade as an empty value and not as 0.
            item.Quantidade = SbsHlpDb.NotNull(row("QTDEXCEP"), "")
            item.ExcluirNasDeclaracoes = IIf(SbsHlpDb.NotNull(row("NINCDECL"), 0) = 0, False, True)

            item.Message = ""
            item.Type = EnumResultType.success
        Catch ex As Exception
            Result.Type = EnumResultType.error
            Result.Erro = ex.HResult
            Result.Message = "CopyExcepcaoTxAdicionalFromGCToEntity Erro:: " & ex.Message
            If Not IsNothing(ex.InnerException) Then Result.Message += vbCrLf & ex.InnerException.Message
        End Try
        item.Message = Result.Message
        item.Type = Result.Type
        item.Erro = Result.Erro
        Return Result
    End Function

#End Region


    '
    'FUNCAO PARA CONVETER BYTE ARRAY PARA STRING
    Private Function Bytes_To_String2(ByVal bytes_Input As Byte()) As String

        Dim sb As StringBuilder = New StringBuilder(bytes_Input.Length * 2)

        For Each b As Byte In bytes_Input
            sb.Append(Hex(b))
        Next

        Return sb.ToString()

    End Function

    'duplica as plicas de um valor a colocar entre plicas numa condicao SQL
    Private Function SqlTexto(ByVal valor As String) As String
        ' Doubles each single quote so the value stays inside a quoted SQL literal. For example,
        ' D'X becomes D''X. Nothing is returned unchanged, and the string concatenation that
        ' follows treats it as "".
        If valor Is Nothing Then Return valor
        Return valor.Replace("'", "''")
    End Function

End Class
