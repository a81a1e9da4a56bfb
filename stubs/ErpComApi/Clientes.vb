' ERP API stand-in: a customer of CLIENTES. See Sessao.vb.

<ComVisible(True), ProgId("SAGEBGCOAPI10.Clientes")>
Public Class Clientes

    Private Shared ReadOnly Mapa(,) As String = {
        {"Codigo", "CODIGO"}, {"Numero", "NUMERO"}, {"CDPOST", "CDPOSTAL"}, {"DESCCA", "DESCCAB"}, {"Email", "EMAIL"}, {"Fax", "FAX"},
        {"GrupoDeEmpresa", "GRUPO_EMPRESA"}, {"INACTI", "INACTIVO"}, {"TPPREC", "TPPRECO"}, {"LOCAL_", "LOCAL"}, {"Morada", "MORADA"},
        {"NCONTR", "NCONTRIB"}, {"Nome", "NOME"}, {"OBSERV", "OBSERV"}, {"ObservacoesExtra", "OBS2"}, {"Pais", "PAIS"}, {"PLAFON", "PLAFOND"},
        {"REGVCT", "REGVCT"}, {"SitioDaEmpresa", "SITIO"}, {"TELEF", "TELEF"}, {"TELEX", "TELEX"}, {"VENDED", "VENDEDOR"}, {"ZONAGE", "ZONAGEO"}, {"SUFCT", "SUFCT"}}

    Private mLido As DataRow
    Private mMensagem As String = ""

    Public Property Codigo As Object
    Public Property Numero As Object
    Public Property CDPOST As Object
    Public Property DESCCA As Object
    Public Property Email As Object
    Public Property Fax As Object
    Public Property GrupoDeEmpresa As Object
    Public Property INACTI As Object
    Public Property TPPREC As Object
    Public Property LOCAL_ As Object
    Public Property Morada As Object
    Public Property NCONTR As Object
    Public Property Nome As Object
    Public Property OBSERV As Object
    Public Property ObservacoesExtra As Object
    Public Property Pais As Object
    Public Property PLAFON As Object
    Public Property REGVCT As Object
    Public Property SitioDaEmpresa As Object
    Public Property TELEF As Object
    Public Property TELEX As Object
    Public Property VENDED As Object
    Public Property ZONAGE As Object
    Public Property SUFCT As Object

    Public Function UltimaMensagem() As String
        Return mMensagem
    End Function

    ''' <summary>Loads the customer with that code; 0 when it exists.</summary>
    Public Function Ler(codigo As String) As Integer
        Return Sessao.Executa(mMensagem, Sub()
                           Dim dt As DataTable = Sessao.Query("SELECT * FROM CLIENTES WHERE CODIGO = @p0", codigo)
                           If dt.Rows.Count = 0 Then Throw New InvalidOperationException("O cliente " & codigo & " não existe.")
                           mLido = dt.Rows(0)
                           Sessao.Carregar(Me, mLido, Mapa)
                       End Sub)
    End Function

    Public Function Validar() As Integer
        Return Sessao.Executa(mMensagem, Sub()
                           If String.IsNullOrWhiteSpace(If(Codigo, "").ToString) Then Throw New InvalidOperationException("O código do cliente é obrigatório.")
                           If String.IsNullOrWhiteSpace(If(Nome, "").ToString) Then Throw New InvalidOperationException("O nome do cliente é obrigatório.")
                       End Sub)
    End Function

    ''' <summary>A new customer from the properties set, the rest from the customer Ler loaded, with the next NUMERO.</summary>
    Public Function Inserir() As Integer
        Return Sessao.Executa(mMensagem, Sub()
                           If Sessao.Query("SELECT CODIGO FROM CLIENTES WHERE CODIGO = @p0", Codigo).Rows.Count > 0 Then Throw New InvalidOperationException("O cliente " & Codigo & " já existe.")
                           Numero = CInt(Sessao.Query("SELECT COALESCE(MAX(NUMERO), 0) + 1 FROM CLIENTES").Rows(0)(0))
                           Dim extra As New List(Of Object)
                           If mLido IsNot Nothing Then
                               For Each col As DataColumn In mLido.Table.Columns
                                   If col.ColumnName <> "DBTS" AndAlso Not Enumerable.Range(0, Mapa.GetLength(0)).Any(Function(i) Mapa(i, 1) = col.ColumnName) Then extra.AddRange({col.ColumnName, mLido(col)})
                               Next
                           End If
                           If INACTI Is Nothing Then INACTI = 0
                           Sessao.Inserir("CLIENTES", Me, Mapa, extra.ToArray)
                       End Sub)
    End Function

    ''' <summary>Writes the properties to the customer Ler loaded.</summary>
    Public Function Alterar() As Integer
        Return Sessao.Executa(mMensagem, Sub()
                           If mLido Is Nothing Then Throw New InvalidOperationException("Não há cliente lido para alterar.")
                           Dim sets As New List(Of String)
                           Dim values As New List(Of Object)
                           For i As Integer = 0 To Mapa.GetUpperBound(0)
                               sets.Add(Mapa(i, 1) & " = @p" & i)
                               values.Add(GetType(Clientes).GetProperty(Mapa(i, 0)).GetValue(Me))
                           Next
                           values.Add(mLido("CODIGO"))
                           Sessao.Query("UPDATE CLIENTES SET " & String.Join(", ", sets) & " WHERE CODIGO = @p" & (values.Count - 1), values.ToArray)
                       End Sub)
    End Function

End Class
