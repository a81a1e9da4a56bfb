Imports System.Data.SqlClient

''' <summary>
''' Groups shared data-access helpers around one configurable database. Each database method builds
''' its connection string from the shared fields through DbSysBuildConnectionString and opens its
''' own connection. It then runs one SQL text, or a short sequence of them, and either returns the
''' rows in a new DataTable or executes a statement without returning rows. Connections live only
''' inside Using blocks, so they are closed even when an exception is rethrown. Free-text where and
''' order arguments are spliced into the SQL as written, so callers write them against the table
''' aliases each query declares.
''' </summary>
Public Class SbsHlpDb
    ''' <summary>
    ''' All members are Shared, so an instance carries no state and the constructor has nothing to
    ''' set up.
    ''' </summary>
    Sub New()
    End Sub

#Region "CONFIG_DATA_PARAMETERS"


    ''' <summary>
    ''' Composite format for SQL Server with four slots: {0} server, {1} catalog, {2} user id and
    ''' {3} password. DbSysBuildConnectionString fills them in that order from the public fields
    ''' below.
    ''' </summary>
    Private Shared mConnstrSql As String = "data source={0};initial catalog={1};persist security info=True;user id={2};password={3};"
    ''' <summary>
    ''' OLE DB template with a single slot, {0}, which DbSysBuildConnectionString fills with
    ''' mDbDataBase. In this mode that value is the Data Source of the provider, not a catalog name.
    ''' </summary>
    Private Shared mConnstrAcc As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};"

    ''' <summary>
    ''' Connection settings are plain public shared fields, read afresh on every
    ''' DbSysBuildConnectionString call. Assigning them changes the target of all later calls in the
    ''' process, including calls already running on other threads that build a new connection
    ''' afterwards.
    ''' </summary>
    Public Shared mDbServer As String = "dbserver.example"
    Public Shared mDbDataBase As String = "SAMPLEDB"
    Public Shared mDbUserId As String = String.Empty
    Public Shared mDbPassword As String = String.Empty
    ''' <summary>
    ''' Selects the provider. Only the value "ACC" picks the OLE DB template and the OleDb branches
    ''' below; any other value, including the default "SQL", uses the SQL Server template. Methods
    ''' that don't branch on this field use SqlClient unconditionally, so they need the SQL Server
    ''' setting.
    ''' </summary>
    Public Shared mDbVersao As String = "SQL"
    Public Shared mConfigFile As String = String.Empty
#End Region


    Public Enum Atributos
        TodosAtributos
        WebAtributos
        WebAtributosComValidacao
    End Enum

    ''' <summary>
    ''' Returns DefaultValue when Value is Nothing or DBNull.Value, otherwise Value itself. The
    ''' DBNull test matters for DataRow cells, because database NULLs arrive as DBNull.Value, not
    ''' Nothing. TxAdicionaisGenericQuery calls NotNull(dr("REGIVANC"), "") so that a NULL column
    ''' value becomes an empty string.
    ''' </summary>
    Public Shared Function NotNull(Of T)(Value As T, DefaultValue As T) As T
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Return DefaultValue
        Else
            Return Value
        End If
    End Function

#Region "CONNECTION STRING"
    ''' <summary>
    ''' Builds the connection string at call time from the shared fields, so it always reflects the
    ''' latest assignments. Nothing is cached and no connection is opened here. Example for SQL
    ''' Server: with mDbServer "S" and mDbDataBase "D", the result begins "data source=S;initial
    ''' catalog=D;persist security info=True;" and is followed by the user id and password fields.
    ''' </summary>
    Public Shared Function DbSysBuildConnectionString() As String
        Dim sRet As String = String.Empty
        If mDbVersao = "ACC" Then
            sRet = String.Format(mConnstrAcc, mDbDataBase)
            ' In ACC mode, angle brackets anywhere in the formatted string become braces after
            ' formatting, so a database value containing "<a>" ends up as "{a}". The SQL Server
            ' branch does no such replacement.
            sRet = sRet.Replace("<", "{")
            sRet = sRet.Replace(">", "}")
        Else
            sRet = String.Format(mConnstrSql, mDbServer, mDbDataBase, mDbUserId, mDbPassword)
        End If
        Return sRet
    End Function
#End Region

#Region "UTIL"
    ''' <summary>
    ''' Walks the public properties declared on type c, not on o.GetType(), and appends "Name =
    ''' Value " plus a newline for each property. For a type with Id = 7 and Nome = "x", the result
    ''' is "Id = 7 " newline "Nome = x " newline. o must be an instance of c or a subtype, since
    ''' PropertyInfo.GetValue throws on an unrelated object. A property holding Nothing prints with
    ''' an empty value. The order follows GetProperties, which does not promise declaration order.
    ''' </summary>
    Public Shared Function DataClassToString(c As Type, o As Object) As String
        Dim ret As String = String.Empty
        Dim properties() As Reflection.PropertyInfo = c.GetProperties()
        For Each p As Reflection.PropertyInfo In properties
            ret += String.Format("{0} = {1} ", p.Name, p.GetValue(o)) + vbNewLine
        Next
        Return ret
    End Function
#End Region

#Region "VALIDACAO DE USER"

#Region "DDL VALIDACAO UTILIZADOR"
    ''' <summary>
    ''' Issues CREATE TABLE for velvovo_SysCustomerValidation with a 500-character Guid key and a
    ''' DataOperacao datetime, both NOT NULL, clustered on Guid. Returns True when the statement
    ''' runs. Any failure is rethrown, including the server error when the table already exists, so
    ''' the caller never receives False. Call UserValidationExists first; the Insert and Get methods
    ''' below assume the table exists.
    ''' </summary>
    Public Shared Function UserValidationCreate() As Boolean
        Dim ret As Boolean
        Dim queryString As String = String.Empty
        Try
            queryString += "CREATE TABLE [dbo].[velvovo_SysCustomerValidation] " + vbCrLf
            queryString += "    ( " + vbCrLf
            queryString += "       [Guid]		    [nvarchar](500) NOT NULL, " + vbCrLf
            queryString += "       [DataOperacao]    [datetime] NOT NULL, " + vbCrLf
            ' The primary key makes Guid unique. A second UserValidationInsert with the same value
            ' fails, and UserValidationGet can return at most one row.
            queryString += "       CONSTRAINT [velvovo_SysCustomerValidation_PK_CustomerID] PRIMARY KEY CLUSTERED  " + vbCrLf
            queryString += "           ( " + vbCrLf
            queryString += "               [Guid] Asc " + vbCrLf
            queryString += "           ) " + vbCrLf
            ' IGNORE_DUP_KEY = OFF makes a duplicate-key insert raise an error instead of being
            ' skipped silently, so the caller of UserValidationInsert sees the failure.
            queryString += "       WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] " + vbCrLf
            queryString += "    ) " + vbCrLf
            queryString += "    ON [PRIMARY] " + vbCrLf

            ' A new connection is opened per call and nothing is shared between methods, so
            ' calling Exists and then Create opens two separate connections.
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                Dim cmd As New SqlCommand(queryString, c)
                ' Opening through cmd.Connection opens c itself; the Using block closes it again
                ' whether or not the statement succeeds.
                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
                ret = True

            End Using

        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
#End Region

#Region "READ VALIDACAO UTILIZADOR"
    ''' <summary>
    ''' Checks the schema metadata of the current catalog instead of querying the table, so it works
    ''' before the table exists. Returns True when any table named velvovo_SysCustomerValidation is
    ''' listed, under any schema owner, and False when none is.
    ''' </summary>
    Public Shared Function UserValidationExists() As Boolean
        Dim ret As Boolean = False
        Dim queryString As String = String.Empty
        Dim result As DataTable = Nothing
        ' New String(3) gives four slots, indexed 0 to 3. They match the four restrictions that
        ' SqlClient's "Tables" collection accepts: catalog, owner, table name and table type.
        ' Slots left as Nothing do not restrict.
        Dim restrictions As String() = New String(3) {}
        Try
            Using connection As New SqlConnection(DbSysBuildConnectionString())
                connection.Open()
                ' Slot 2 is the table name. With catalog, owner and type left open, a table of
                ' this name in any schema of the connected catalog counts.
                restrictions(2) = "velvovo_SysCustomerValidation"
                result = connection.GetSchema("Tables", restrictions)
                If result.Rows.Count = 0 Then
                    ret = False
                Else
                    ret = True
                End If
                connection.Close()
                result.Dispose()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
#End Region

#Region "INSERT VALIDACAO UTILIZADOR"
    ''' <summary>
    ''' Records a guid stamped with the server's current time from GETDATE(), not the client clock.
    ''' A Nothing guid is stored as an empty string. Inserting a guid that is already present
    ''' violates the primary key, and the SqlException is rethrown.
    ''' </summary>
    Public Shared Sub UserValidationInsert(guid As String)
        Dim queryString As String = String.Empty
        queryString += "INSERT INTO  [velvovo_SysCustomerValidation] "
        queryString += "             ([Guid], [DataOperacao]) "
        queryString += "       VALUES(  @guid "
        queryString += "              , GETDATE() "
        queryString += "             ) "
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                Dim cmd As New SqlCommand(queryString, c)
                ' If(guid, "") substitutes the empty string only when guid is Nothing, so
                ' AddWithValue always receives a string value. The same pattern recurs throughout
                ' the file.
                cmd.Parameters.AddWithValue("@guid", If(guid, ""))
                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

#Region "SELECT VALIDACAO UTILIZADOR"
    ''' <summary>
    ''' Returns every column of the rows whose Guid equals the argument. Because Guid is the key
    ''' created by UserValidationCreate, the table holds zero or one row. An unknown guid gives an
    ''' empty table, not Nothing.
    ''' </summary>
    Public Shared Function UserValidationGet(guid As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT  * FROM [velvovo_SysCustomerValidation] WHERE Guid=@guid "
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@guid", If(guid, ""))
                    ' Fill adds one DataRow per result row to ret and creates the columns from the
                    ' result schema, so the caller sees the table's own column names.
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
#End Region

#End Region


#Region "CLIENTES"
    ''' <summary>
    ''' Returns customer rows from CLIENTES (alias C) with descriptions added through LEFT joins on
    ''' ZONAGEO (Z), VENDEDOR (V), PAISES (P) and CODPOST (T). CLCLIE (L) is also joined: it adds no
    ''' columns but can be referenced in iSearchString. iSearchString and iOrderBy are raw SQL
    ''' fragments placed after WHERE and ORDER BY. PASSWORD and USERID are always empty literals
    ''' here, so the result keeps those columns without reading any stored value.
    ''' </summary>
    Public Shared Function ClientesGenericQuery(iSearchString As String, Optional iOrderBy As String = "", Optional iMaxElem As Int32 = 0, Optional iAttachAtributos As Atributos = Atributos.TodosAtributos) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        ' Zero or a negative iMaxElem means no limit; a positive value becomes TOP(n), so 25 gives
        ' "SELECT TOP(25)". Without iOrderBy, which n rows come back is not fixed by the query.
        If iMaxElem <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & iMaxElem & ") " & vbCrLf
        End If
        queryString += "                C.[CODIGO]   " & vbCrLf
        queryString += "               ,C.[NUMERO]   " & vbCrLf
        queryString += "               ,C.[CDPOSTAL]   " & vbCrLf
        queryString += "         	  ,T.[DESCR]		AS CDPOSTALDESCR   " & vbCrLf
        queryString += "         	  ,C.[DESCCAB]   " & vbCrLf
        queryString += "         	  ,C.[DESCCOMP]   " & vbCrLf
        queryString += "         	  ,C.[EMAIL]   " & vbCrLf
        queryString += "         	  ,C.[FAX]   " & vbCrLf
        queryString += "         	  ,C.[GRUPO_EMPRESA]   AS GRUPO " & vbCrLf
        queryString += "         	  ,C.[INACTIVO]   " & vbCrLf
        queryString += "         	  ,C.[TPPRECO]   " & vbCrLf
        queryString += "         	  ,C.[LOCAL]   " & vbCrLf
        queryString += "               ,C.[MORADA]   " & vbCrLf
        queryString += "         	  ,C.[NOME]   " & vbCrLf
        queryString += "         	  ,C.[NCONTRIB]   " & vbCrLf
        queryString += "         	  ,C.[OBSERV]   " & vbCrLf
        queryString += "         	  ,C.[OBS2]   " & vbCrLf
        queryString += "         	  ,C.[PAIS]   " & vbCrLf
        queryString += "         	  ,P.DESCR			AS PAISDESCR    " & vbCrLf
        queryString += "         	  ,''				AS PASSWORD   " & vbCrLf
        queryString += "         	  ,C.[PLAFOND]   " & vbCrLf
        queryString += "         	  ,C.[REGVCT]   " & vbCrLf
        queryString += "         	  ,C.[SITIO]   " & vbCrLf
        queryString += "               ,C.[TELEF]         " & vbCrLf
        queryString += "               ,C.[TELEX]   " & vbCrLf
        queryString += "         	  ,''				AS USERID    " & vbCrLf
        queryString += "         	  ,C.[VENDEDOR]   " & vbCrLf
        queryString += "         	  ,V.NOME   		AS VENDEDORDESCR    " & vbCrLf
        queryString += "         	  ,C.[ZONAGEO]   " & vbCrLf
        queryString += "         	  ,Z.DESCR			AS ZONAGEOGRAFICADESCR    " & vbCrLf
        queryString += "         	  ,C.DBTS    " & vbCrLf
        queryString += "         	  ,C.SUFCT    " & vbCrLf
        ' Every join is LEFT OUTER, so a customer is kept even when its zone, salesperson, country
        ' or postal code has no match; the matching description column is then NULL. If CLCLIE
        ' holds more than one row for a CODIGO, that customer appears once per match.
        queryString += "           FROM [CLIENTES] AS C    " & vbCrLf
        queryString += "         		LEFT OUTER JOIN ZONAGEO AS Z    " & vbCrLf
        queryString += "         			ON C.ZONAGEO=Z.ZONA    " & vbCrLf
        queryString += "         		LEFT OUTER JOIN VENDEDOR AS V    " & vbCrLf
        queryString += "         			ON C.VENDEDOR=V.CODIGO    " & vbCrLf
        queryString += "         		LEFT OUTER JOIN PAISES AS P    " & vbCrLf
        queryString += "         			ON C.PAIS=P.COD    " & vbCrLf
        queryString += "         		LEFT OUTER JOIN CODPOST AS T    " & vbCrLf
        queryString += "         			ON C.CDPOSTAL=T.COD    " & vbCrLf
        queryString += "         		LEFT OUTER JOIN CLCLIE AS L    " & vbCrLf
        queryString += "         			ON C.CODIGO=L.CODIGO    " & vbCrLf
        ' In VB a Nothing string compares equal to "", so both an empty and a Nothing argument
        ' skip the clause. IIf evaluates both branches, and concatenating "WHERE " with Nothing is
        ' harmless. Any other text follows "WHERE " unchanged: "C.INACTIVO=0" becomes "WHERE
        ' C.INACTIVO=0". It must therefore name columns through the aliases declared above.
        queryString = queryString & IIf(iSearchString = "", "", "WHERE " + iSearchString) & vbCrLf
        queryString = queryString & IIf(iOrderBy = "", "", "ORDER BY " + iOrderBy) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                ' The adapter uses the connection opened just before. Fill leaves an already open
                ' connection open, and the outer Using block closes it afterwards.
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function


    ''' <summary>
    ''' A lighter form of the customer query. It returns six CLIENTES columns under fixed aliases
    ''' (NCONTRIB as NIF, TPPRECO as LINPRECO, GRUPO_EMPRESA as GRUPO), with no joins and no row
    ''' limit. Where may refer to alias C or to bare column names. Order may also use the output
    ''' aliases, since SQL Server resolves ORDER BY against the select list.
    ''' </summary>
    Public Shared Function ClientesGenericQueryLight(Where As String, Order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT    C.[CODIGO]             AS CODIGO " & vbCrLf
        queryString += "         ,C.[NOME]               AS NOME " & vbCrLf
        queryString += "         ,C.[NCONTRIB]           AS NIF " & vbCrLf
        queryString += "         ,C.[TPPRECO]            AS LINPRECO" & vbCrLf
        queryString += "         ,C.[GRUPO_EMPRESA]      AS GRUPO " & vbCrLf
        queryString += "         ,C.[DESCCOMP]           AS DESCCOMP " & vbCrLf
        queryString += "  FROM   [CLIENTES] AS C   " & vbCrLf
        queryString = queryString & IIf(Where = "", "", "WHERE " + Where) & vbCrLf
        queryString = queryString & IIf(Order = "", "", "ORDER BY " + Order) & vbCrLf

        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns a one-row, one-column table holding the largest NUMERO in CLIENTES, named ULTUSADO.
    ''' MAX over an empty table yields NULL, so the cell is then DBNull.Value rather than missing;
    ''' read it through NotNull. Nothing here reserves the value, so two callers reading at the same
    ''' time see the same maximum.
    ''' </summary>
    Public Shared Function ClientesUltimoNumeroUsado() As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT MAX([NUMERO]) AS ULTUSADO FROM [CLIENTES] " & vbCrLf

        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Despite sharing the ULTUSADO name with ClientesUltimoNumeroUsado, this returns the largest
    ''' CODIGO between inicio and fim inclusive. The bounds are sent as nvarchar, so they compare as
    ''' text under the column collation. With inicio "C100" and fim "C199", "C1000" falls inside,
    ''' because "0" sorts before "9" in the third character. "C1999" falls outside, because it
    ''' extends "C199" and so sorts after it. No code in range gives a DBNull cell.
    ''' </summary>
    Public Shared Function ClientesUltimoNumeroUsadoEmIntervalo(inicio As String, fim As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT MAX([CODIGO]) AS ULTUSADO FROM [CLIENTES] WHERE [CODIGO] >=@inicio AND CODIGO <=@fim " & vbCrLf

        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@inicio", If(inicio, ""))
                    da.SelectCommand.Parameters.AddWithValue("@fim", If(fim, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns, as ULTCODIGO, the highest CODIGO that starts with "W", excluding DefaultCodigo.
    ''' With codes W001, W002 and W999 and DefaultCodigo "W999", the result is W002, so a default
    ''' code that sorts highest never becomes the maximum. If nothing qualifies, the cell is DBNull.
    ''' </summary>
    Public Shared Function ClientesUltimoCodigoUsadoGriloWeb(DefaultCodigo As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT MAX([CODIGO]) AS ULTCODIGO FROM [CLIENTES] WHERE LEFT([CODIGO],1) ='W' and CODIGO <>@DefaultCodigo" & vbCrLf

        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@DefaultCodigo", If(DefaultCodigo, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Writes IntranetUsername and IntranetPassword on the CLIENTES row whose CODIGO matches;
    ''' Nothing arguments are stored as empty strings. The affected-row count from ExecuteNonQuery
    ''' is discarded, so an unknown Codigo changes nothing and raises nothing.
    ''' </summary>
    Public Shared Sub ClientesAutenticacaoUpdate(Codigo As String, UserId As String, Password As String)
        Dim queryString As String = String.Empty
        queryString += "UPDATE [CLIENTES] "
        queryString += "   SET [IntranetUsername]=@userid "
        queryString += "     , [IntranetPassword]=@password "
        queryString += " WHERE [CODIGO]=@codigo "
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                Dim cmd As New SqlCommand(queryString, c)
                cmd.Parameters.AddWithValue("@userid", If(UserId, ""))
                cmd.Parameters.AddWithValue("@password", If(Password, ""))
                cmd.Parameters.AddWithValue("@codigo", If(Codigo, ""))
                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns one row with the highest dbts in CLIENTES, as column DBTS; an empty table gives a
    ''' DBNull cell. The same SQL text serves both providers.
    ''' </summary>
    Public Shared Function ClientesUltimoAlterado() As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT MAX(dbts) AS DBTS FROM [CLIENTES] " & vbCrLf

        Try
            ' The connection type must match what DbSysBuildConnectionString produced. In ACC mode
            ' that string carries a Provider keyword, which OleDbConnection accepts and
            ' SqlConnection rejects, so this branch is what lets the query run in either mode.
            If mDbVersao = "ACC" Then
                Using c As New Data.OleDb.OleDbConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.OleDb.OleDbDataAdapter(queryString, c)
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            Else
                Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Lists the open items of one customer (VLPENDE not zero, TPTERC 2, TPCNT from 1 to 5) whose
    ''' DATADOC lies within the two dates, aggregated per document. PENDENTE is inner-joined with
    ''' CLIENTES, CARTEIRA and ZONAGEO in the WHERE clause. An item is therefore dropped when its
    ''' customer has no ZONAGEO match or its TPCNT has no CARTEIRA row. Both dates go through CDate,
    ''' so text the current culture can't read throws InvalidCastException before any SQL runs.
    ''' </summary>
    Public Shared Function ClienteExtratoPendentes(cliente As String, datainicial As String, datafinal As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        Try
            Dim dataIniAux As String
            Dim dataFimAux As String

            ' Formatting with literal dashes and then swapping them for slashes gives
            ' month/day/year text, with two-digit month and day and a four-digit year, whatever
            ' date separator the current culture uses. The result is spliced into the SQL below as
            ' a quoted literal, so the server session must read slash dates month first.
            dataIniAux = Format(CDate(datainicial), "MM-dd-yyyy")
            dataIniAux = dataIniAux.Replace("-", "/")

            dataFimAux = Format(CDate(datafinal), "MM-dd-yyyy")
            dataFimAux = dataFimAux.Replace("-", "/")

            queryString += "SELECT	  [PENDENTE].[TPCNT]																AS DOCCARTEIRACOD            " & vbCrLf
            queryString += "			, [CARTEIRA].[DESCRI]																AS DOCCARTEIRANOME           " & vbCrLf
            queryString += "			, [PENDENTE].[TPDOC]																AS DOCUMTIPO                 " & vbCrLf
            queryString += "			, [PENDENTE].[NNUMDOC]																AS DOCUMNUMERO               " & vbCrLf
            queryString += "			, [PENDENTE].[SERIE]																AS DOCNUMSERIE               " & vbCrLf
            queryString += "			, CASE                                                                                                           " & vbCrLf
            ' DOCNUMSERIEFOR shows VNUM when AREAGES is 7 and VNUM is not empty. Otherwise it
            ' shows SERIE and NNUMDOC joined by a slash, so SERIE 1 and NNUMDOC 42 give "1/42".
            queryString += "				WHEN [PENDENTE].[AREAGES]=7 And [PENDENTE].[VNUM]<>'' THEN [PENDENTE].[VNUM]                                 " & vbCrLf
            queryString += "				ELSE CAST ([PENDENTE].[SERIE] as  nvarchar )+'/'+ CAST ([PENDENTE].[NNUMDOC] as  nvarchar )                  " & vbCrLf
            queryString += "			  END																			    AS DOCNUMSERIEFOR            " & vbCrLf
            queryString += "			, [PENDENTE].[DATADOC]																AS DATADOCUMENTO             " & vbCrLf
            ' The factor 2*ABS(DEBCRED-TPTERC)-1 turns a difference into a sign. With TPTERC fixed
            ' at 2 by the filter below, DEBCRED 2 gives 2*0-1 = -1 and DEBCRED 1 gives 2*1-1 = +1.
            ' A VLDOCESC of 100 with DEBCRED 1 and one of 40 with DEBCRED 2 in the same group
            ' therefore sum to 60. The next column signs the pending amount VLPENESC the same way.
            queryString += "			, SUM(([PENDENTE].[VLDOCESC]*(2*ABS([PENDENTE].[DEBCRED]-[PENDENTE].[TPTERC])-1)))	AS DOCUMENTOVALOR            " & vbCrLf
            queryString += "			, SUM([PENDENTE].[VLPENESC]*(2*ABS([PENDENTE].[DEBCRED]-[PENDENTE].[TPTERC])-1))	AS DOCUMENTOVALORPENDENTE    " & vbCrLf
            queryString += "			, [PENDENTE].[DATAVENC]																AS DATAVENCIMENTO            " & vbCrLf
            queryString += "			, [PENDENTE].[DATAPGT]																AS DATAPAGAMENTO             " & vbCrLf
            queryString += "			, [PENDENTE].[MOEDA]																AS DOCMOEDA                  " & vbCrLf
            queryString += "FROM	PENDENTE, CLIENTES, CARTEIRA, ZONAGEO                                                                                " & vbCrLf
            queryString += "WHERE ([PENDENTE].[TERCEIRO] = [CLIENTES].[CODIGO]) And                                                                   " & vbCrLf
            queryString += "	  ([PENDENTE].[TPCNT] = [CARTEIRA].[CODIGO]) And                                                                         " & vbCrLf
            queryString += "	  ([CLIENTES].[ZONAGEO] = [ZONAGEO].[ZONA]) And                                                                          " & vbCrLf
            queryString += "	  ( [PENDENTE].[VLPENDE]<>0 ) And                                                                                        " & vbCrLf
            ' Both range bounds use @cliente, so the range reduces to an exact match on TERCEIRO.
            ' The (0=0) terms are always true and filter nothing.
            queryString += "	  ( [PENDENTE].[TERCEIRO] >= @cliente AND [PENDENTE].[TERCEIRO] <= @cliente AND                        " & vbCrLf
            queryString += "	  (0=0) And (0=0) And                                                                                                    " & vbCrLf
            queryString += "	  ( [PENDENTE].[TPCNT] = 1 Or [PENDENTE].[TPCNT] = 2 Or [PENDENTE].[TPCNT] = 3 Or [PENDENTE].[TPCNT] = 4 Or [PENDENTE].[TPCNT] = 5 ) And  " & vbCrLf
            ' The dates enter as quoted text, not as parameters. The server converts them to the
            ' DATADOC type for the comparison, which is where the month-first reading applies.
            queryString += "	  [PENDENTE].[DATADOC] >= '" + dataIniAux + "' AND [PENDENTE].[DATADOC] <= '" + dataFimAux + "' AND [PENDENTE].[TPTERC] = 2 )            " & vbCrLf
            ' Rows are grouped by TPDOC, SERIE and NNUMDOC, the dates, customer, carteira,
            ' currency and several derived expressions. PENDENTE rows that agree on all of these
            ' collapse into one output row, with its two amounts summed. Every non-aggregated
            ' output column appears in this list, which SQL Server requires; a column added to the
            ' select list must be added here too.
            queryString += "GROUP BY [PENDENTE].[TPDOC], [PENDENTE].[SERIE], [PENDENTE].[NNUMDOC], [PENDENTE].[DATADOC], [PENDENTE].[DATAVENC], [PENDENTE].[TERCEIRO], [CLIENTES].[NOME], [PENDENTE].[TPCNT], [PENDENTE].[MOEDA], CASE WHEN [PENDENTE].[VLDOC]<>0 THEN [PENDENTE].[VLDOCESC]/[PENDENTE].[VLDOC] ELSE 1 END , [CARTEIRA].[DESCRI], CASE WHEN [PENDENTE].[AREAGES]=7 AND [PENDENTE].[VNUM]<>'' THEN [PENDENTE].[VNUM] ELSE  CAST ([PENDENTE].[SERIE] as  nvarchar )+'/'+ CAST ([PENDENTE].[NNUMDOC] as  nvarchar ) END , [PENDENTE].[DATAPGT], [CLIENTES].[ZONAGEO], [ZONAGEO].[DESCR], [PENDENTE].[VENDEDOR], '@C00136[18;2; ' + CAST([PENDENTE].[VENDEDOR] as nvarchar) + ' ]', [CLIENTES].[NOME]+[PENDENTE].[TERCEIRO], RIGHT('00000000000000' + CAST([PENDENTE].[NNUMDOC] as nvarchar), 10), RIGHT('00000000000000' + CAST([PENDENTE].[SERIE] as nvarchar), 2), [PENDENTE].[TPDOC]+RIGHT('00000000000000' + CAST([PENDENTE].[SERIE] as nvarchar), 2)+RIGHT('00000000000000' + CAST([PENDENTE].[NNUMDOC] as nvarchar), 10)  " & vbCrLf

            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@cliente", If(cliente, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Produces a customer statement through the scratch table velvovo_EXTHIS in five steps, each
    ''' on its own connection: 1. delete this user's rows for the customer; 2. run the stored
    ''' procedure velvovo_extracto; 3. read the opening balance into the caller's dtSaldoAnterior;
    ''' 4. read the movements into the returned table; 5. delete the scratch rows again. The reads
    ''' depend on the procedure leaving rows for this user and customer. Rows are keyed by UTIL and
    ''' TERCEIRO, so calls with the same userNext and cliente must not overlap.
    ''' </summary>
    Public Shared Function ClienteExtratoHistorico(userNext As String, cliente As String, datainicial As String, datafinal As String, dtSaldoAnterior As DataTable) As DataTable
        Dim ret As New DataTable, ret2 As New DataTable, queryString As String = String.Empty
        Try
            Dim dataIniAux As String
            Dim dataFimAux As String

            ' Uses the same month-first formatting as ClienteExtratoPendentes. Here the strings
            ' are passed to the procedure as string parameters.
            dataIniAux = Format(CDate(datainicial), "MM-dd-yyyy")
            dataIniAux = dataIniAux.Replace("-", "/")

            dataFimAux = Format(CDate(datafinal), "MM-dd-yyyy")
            dataFimAux = dataFimAux.Replace("-", "/")
            '--------------------------------
            '-- GET SALDO ANTERIOR -----
            '--------------------------------
            queryString = String.Empty
            ' This first delete clears rows that an earlier call may have left, for example one
            ' that failed before its final delete. The procedure then starts from no scratch rows
            ' for this user and customer.
            queryString += "DELETE   FROM [velvovo_EXTHIS]                                               " & vbCrLf
            queryString += "WHERE	velvovo_EXTHIS.UTIL=@userNext AND                          " & vbCrLf
            queryString += "			velvovo_EXTHIS.TERCEIRO=@cliente                           " & vbCrLf
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                ' A DELETE run through SqlDataAdapter.Fill executes as the select command and
                ' returns no result set, so ret gains no rows. Fill is used here only to execute
                ' the statement.
                Using adpt As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    adpt.SelectCommand.Parameters.AddWithValue("@userNext", If(userNext, ""))
                    adpt.SelectCommand.Parameters.AddWithValue("@cliente", If(cliente, ""))
                    adpt.Fill(ret)
                End Using
                c.Close()
            End Using

            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Dim cmd As New SqlCommand
                cmd.Connection = c
                ' The procedure receives TipoTerceiro fixed at 2, the user, the formatted dates as
                ' strings, and the customer as both TerceiroInicial and TerceiroFinal, so the
                ' range covers exactly one customer.
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "velvovo_extracto"
                Dim spParam6 As New SqlParameter("@TipoTerceiro", 2)
                spParam6.Direction = ParameterDirection.Input
                spParam6.DbType = DbType.Int32
                cmd.Parameters.Add(spParam6)
                Dim spParam7 As New SqlParameter("@Utilizador", userNext)
                spParam7.Direction = ParameterDirection.Input
                spParam7.DbType = DbType.String
                cmd.Parameters.Add(spParam7)
                Dim spParam1 As New SqlParameter("@DataInicial", dataIniAux)
                spParam1.Direction = ParameterDirection.Input
                spParam1.DbType = DbType.String
                cmd.Parameters.Add(spParam1)
                Dim spParam2 As New SqlParameter("@DataFinal", dataFimAux)
                spParam2.Direction = ParameterDirection.Input
                spParam2.DbType = DbType.String
                cmd.Parameters.Add(spParam2)
                Dim spParam3 As New SqlParameter("@TerceiroInicial", cliente)
                spParam3.Direction = ParameterDirection.Input
                spParam3.DbType = DbType.String
                cmd.Parameters.Add(spParam3)
                Dim spParam4 As New SqlParameter("@TerceiroFinal", cliente)
                spParam4.Direction = ParameterDirection.Input
                spParam4.DbType = DbType.String
                cmd.Parameters.Add(spParam4)
                ' Any result set the procedure returns lands in ret2, which is not returned. The
                ' method relies on the procedure's effect on velvovo_EXTHIS, not on its output.
                Using adpt As New Data.SqlClient.SqlDataAdapter(cmd)
                    adpt.Fill(ret2)
                End Using
                c.Close()
            End Using

            queryString = String.Empty
            ' Opening balance: rows with TPDOC 'ANT', no DATA, and SERIE and NUMERO zero are
            ' summed per carteira. SALDO negates amounts with DEBCRE 1 and keeps the others. So
            ' 100 with DEBCRE 1 plus 30 with DEBCRE 2 give DOCUMENTOVALORDEB 100,
            ' DOCUMENTOVALORCRE 30 and SALDO -70. DOCUMENTODEBCRED sums the DEBCRE codes
            ' themselves, giving 3 in that example.
            queryString += "SELECT	  EXTHIS.CARTEIRA			AS DOCCARTEIRACOD           " & vbCrLf
            queryString += "			, CARTEIRA.DESCRI			AS DOCCARTEIRANOME          " & vbCrLf
            queryString += "			, EXTHIS.DATA				AS DATADOCUMENTO            " & vbCrLf
            queryString += "			, EXTHIS.HORA				AS DOCUMHORA                " & vbCrLf
            queryString += "			, EXTHIS.TPDOC				AS DOCUMTIPO                " & vbCrLf
            queryString += "			, TPDOC.DESCR				AS DOCUMTIPODESCRICAO       " & vbCrLf
            queryString += "			, EXTHIS.SERIE				AS DOCNUMSERIE              " & vbCrLf
            queryString += "			, EXTHIS.NUMERO				AS DOCUMNUMERO              " & vbCrLf
            queryString += "			, EXTHIS.VNUM				AS DOCUMVOSSONUM            " & vbCrLf
            queryString += "			, SUM(EXTHIS.VALORMB)   	AS DOCUMENTOVALOR           " & vbCrLf
            queryString += "			, SUM(EXTHIS.DESCMB) 		AS DOCUMDESCONTO            " & vbCrLf
            queryString += "			, SUM(CASE                                              " & vbCrLf
            queryString += "				WHEN EXTHIS.DEBCRE=1 THEN EXTHIS.VALORMB            " & vbCrLf
            queryString += "				ELSE 0                                              " & vbCrLf
            queryString += "			  END)						AS DOCUMENTOVALORDEB        " & vbCrLf
            queryString += "			, SUM(CASE                                              " & vbCrLf
            queryString += "				WHEN EXTHIS.DEBCRE=2 THEN EXTHIS.VALORMB            " & vbCrLf
            queryString += "				ELSE 0                                              " & vbCrLf
            queryString += "			  END)						AS DOCUMENTOVALORCRE		" & vbCrLf
            queryString += "			, SUM(EXTHIS.DEBCRE)  	    AS DOCUMENTODEBCRED         " & vbCrLf
            queryString += "			, SUM(CASE                                              " & vbCrLf
            queryString += "				WHEN EXTHIS.DEBCRE=1 THEN EXTHIS.VALORMB * -1       " & vbCrLf
            queryString += "				ELSE EXTHIS.VALORMB * 1                             " & vbCrLf
            queryString += "			  END)						AS SALDO                    " & vbCrLf
            ' SALDODEBCRED is just the first character of the carteira description, or NULL when
            ' the LEFT join finds no CARTEIRA row.
            queryString += "			, LEFT(CARTEIRA.DESCRI,1)	AS SALDODEBCRED             " & vbCrLf
            queryString += "FROM		velvovo_EXTHIS AS EXTHIS                                    " & vbCrLf
            queryString += "				LEFT OUTER JOIN CARTEIRA                            " & vbCrLf
            queryString += "					ON EXTHIS.CARTEIRA=CARTEIRA.CODIGO              " & vbCrLf
            queryString += "				LEFT OUTER JOIN TPDOC                               " & vbCrLf
            queryString += "					On EXTHIS.TPDOC=TPDOC.CODIGO                    " & vbCrLf
            queryString += "WHERE	EXTHIS.UTIL=@userNext AND                      " & vbCrLf
            queryString += "			EXTHIS.TERCEIRO=@cliente AND                   " & vbCrLf
            queryString += "			EXTHIS.TPDOC='ANT' AND                                  " & vbCrLf
            queryString += "			EXTHIS.DATA Is NULL And                                 " & vbCrLf
            queryString += "			EXTHIS.SERIE = 0 And                                    " & vbCrLf
            queryString += "			EXTHIS.NUMERO = 0                                       " & vbCrLf
            queryString += "GROUP BY   EXTHIS.CARTEIRA   			                        " & vbCrLf
            queryString += "			, CARTEIRA.DESCRI   			                        " & vbCrLf
            queryString += "			, EXTHIS.DATA      			                            " & vbCrLf
            queryString += "			, EXTHIS.HORA	   			                            " & vbCrLf
            queryString += "			, EXTHIS.TPDOC	   			                            " & vbCrLf
            queryString += "			, TPDOC.DESCR	   			                            " & vbCrLf
            queryString += "			, EXTHIS.SERIE	   			                            " & vbCrLf
            queryString += "			, EXTHIS.NUMERO	   			                            " & vbCrLf
            queryString += "			, EXTHIS.VNUM	   			                            " & vbCrLf
            queryString += "ORDER BY	EXTHIS.CARTEIRA, EXTHIS.DATA, EXTHIS.HORA      			" & vbCrLf

            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@userNext", If(userNext, ""))
                    da.SelectCommand.Parameters.AddWithValue("@cliente", If(cliente, ""))
                    ' Rows go into the caller's table, not into ret, so dtSaldoAnterior must not
                    ' be Nothing. If that table has no primary key, rows already in it stay and
                    ' these are appended after them.
                    da.Fill(dtSaldoAnterior)
                End Using
                c.Close()
            End Using

            '--------------------------------
            '-- GET MOVIMENTOS -----
            '--------------------------------
            queryString = String.Empty
            ' Movements use the complement of the opening-balance filter: TPDOC not 'ANT', DATA
            ' present, and SERIE and NUMERO non-zero. There is one output row per scratch row,
            ' with no grouping. Here SALDO is the raw VALORMB without the DEBCRE sign, and
            ' DOCUMENTODEBCRED is the row's own DEBCRE. Rows meeting neither filter, such as an
            ' 'ANT' row that has a date, appear in neither table.
            queryString += "SELECT	  EXTHIS.CARTEIRA			AS DOCCARTEIRACOD                   " & vbCrLf
            queryString += "			, CARTEIRA.DESCRI			AS DOCCARTEIRANOME                  " & vbCrLf
            queryString += "			, EXTHIS.DATA				AS DATADOCUMENTO                    " & vbCrLf
            queryString += "			, EXTHIS.HORA				AS DOCUMHORA                        " & vbCrLf
            queryString += "			, EXTHIS.TPDOC				AS DOCUMTIPO                        " & vbCrLf
            queryString += "			, TPDOC.DESCR				AS DOCUMTIPODESCRICAO               " & vbCrLf
            queryString += "			, EXTHIS.SERIE				AS DOCNUMSERIE                      " & vbCrLf
            queryString += "			, EXTHIS.NUMERO				AS DOCUMNUMERO                      " & vbCrLf
            queryString += "			, EXTHIS.VNUM				AS DOCUMVOSSONUM                    " & vbCrLf
            queryString += "			, EXTHIS.VALORMB			AS DOCUMENTOVALOR                   " & vbCrLf
            queryString += "			, EXTHIS.DESCMB 			AS DOCUMDESCONTO                    " & vbCrLf
            queryString += "			, CASE                                                          " & vbCrLf
            queryString += "				WHEN EXTHIS.DEBCRE=1 THEN EXTHIS.VALORMB                    " & vbCrLf
            queryString += "				ELSE 0                                                      " & vbCrLf
            queryString += "			  END						AS DOCUMENTOVALORDEB                " & vbCrLf
            queryString += "			, CASE                                                          " & vbCrLf
            queryString += "				WHEN EXTHIS.DEBCRE=2 THEN EXTHIS.VALORMB                    " & vbCrLf
            queryString += "				ELSE 0                                                      " & vbCrLf
            queryString += "			  END						AS DOCUMENTOVALORCRE		        " & vbCrLf
            queryString += "			, EXTHIS.DEBCRE			    AS DOCUMENTODEBCRED                 " & vbCrLf
            queryString += "			, EXTHIS.VALORMB 			As SALDO                            " & vbCrLf
            queryString += "			, LEFT(CARTEIRA.DESCRI,1)	As SALDODEBCRED                     " & vbCrLf
            queryString += "FROM		velvovo_EXTHIS AS EXTHIS                                            " & vbCrLf
            queryString += "				LEFT OUTER JOIN CARTEIRA                                    " & vbCrLf
            queryString += "					On EXTHIS.CARTEIRA=CARTEIRA.CODIGO                      " & vbCrLf
            queryString += "				LEFT OUTER JOIN TPDOC                                       " & vbCrLf
            queryString += "					On EXTHIS.TPDOC=TPDOC.CODIGO                            " & vbCrLf
            queryString += "WHERE	EXTHIS.UTIL=@userNext AND                              " & vbCrLf
            queryString += "			EXTHIS.TERCEIRO=@cliente AND                           " & vbCrLf
            queryString += "			EXTHIS.TPDOC<>'ANT' AND                                         " & vbCrLf
            queryString += "			EXTHIS.DATA Is Not NULL And                                     " & vbCrLf
            queryString += "			EXTHIS.SERIE <> 0 And                                           " & vbCrLf
            queryString += "			EXTHIS.NUMERO <> 0                                              " & vbCrLf
            ' Sorting by carteira, then DATA and HORA, keeps each carteira's movements together
            ' and in time order.
            queryString += "ORDER BY	EXTHIS.CARTEIRA, EXTHIS.DATA, EXTHIS.HORA                       " & vbCrLf

            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@userNext", If(userNext, ""))
                    da.SelectCommand.Parameters.AddWithValue("@cliente", If(cliente, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using

            '-------------------------------------
            '--- DELETE FROM TABELA INTERMÉDIA 
            '-------------------------------------
            queryString = String.Empty
            ' Final cleanup of the scratch rows. Running it through Fill(ret) adds nothing to ret,
            ' because a DELETE yields no result set, so the method still returns the movement rows
            ' read above. If an earlier step throws, this delete is skipped, and the rows remain
            ' until the next call's first delete.
            queryString += "DELETE   FROM [velvovo_EXTHIS]                                                   " & vbCrLf
            queryString += "WHERE	velvovo_EXTHIS.UTIL=@userNext AND                              " & vbCrLf
            queryString += "			velvovo_EXTHIS.TERCEIRO=@cliente                               " & vbCrLf

            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@userNext", If(userNext, ""))
                    da.SelectCommand.Parameters.AddWithValue("@cliente", If(cliente, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

    '################### FORNECEDORES ###################
#Region "FORNECEDORES"

    ''' <summary>
    ''' Supplier counterpart of ClientesGenericQuery over FORNEC (alias C), with the same ZONAGEO,
    ''' PAISES and CODPOST joins, no salesperson join, and CLFORN (L) joined on CODIGO. Here
    ''' PASSWORD comes from L.CL01, so it is NULL when CLFORN has no row for the supplier; USERID is
    ''' an empty literal. Zero or a negative NumElementos means no TOP.
    ''' </summary>
    Public Shared Function FornecedoresGenericQuery(where As String, order As String, NumElementos As Int32, Optional atr As Atributos = Atributos.TodosAtributos) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        If NumElementos <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & NumElementos & ") " & vbCrLf
        End If
        queryString += "                C.[CODIGO]   " & vbCrLf
        queryString += "               ,C.[NUMERO]   " & vbCrLf
        queryString += "               ,C.[CDPOSTAL]   " & vbCrLf
        queryString += "         	  ,T.[DESCR]		AS CDPOSTALDESCR   " & vbCrLf
        queryString += "         	  ,C.[DESCCAB]   " & vbCrLf
        queryString += "         	  ,C.[EMAIL]   " & vbCrLf
        queryString += "         	  ,C.[FAX]   " & vbCrLf
        queryString += "         	  ,C.[GRUPO_EMPRESA]   AS GRUPO " & vbCrLf
        queryString += "         	  ,C.[INACTIVO]   " & vbCrLf
        queryString += "         	  ,C.[LOCAL]   " & vbCrLf
        queryString += "               ,C.[MORADA]   " & vbCrLf
        queryString += "         	  ,C.[NOME]   " & vbCrLf
        queryString += "         	  ,C.[NCONTRIB]   " & vbCrLf
        queryString += "         	  ,C.[OBSERV]   " & vbCrLf
        queryString += "         	  ,C.[OBS2]   " & vbCrLf
        queryString += "         	  ,C.[PAIS]   " & vbCrLf
        queryString += "         	  ,P.DESCR			AS PAISDESCR    " & vbCrLf
        queryString += "         	  ,L.CL01			AS PASSWORD   " & vbCrLf
        queryString += "         	  ,C.[PLAFOND]   " & vbCrLf
        queryString += "         	  ,C.[REGVCT]   " & vbCrLf
        queryString += "         	  ,C.[SITIO]   " & vbCrLf
        queryString += "               ,C.[TELEF]         " & vbCrLf
        queryString += "               ,C.[TELEX]   " & vbCrLf
        queryString += "         	  ,''				AS USERID    " & vbCrLf
        queryString += "         	  ,C.[ZONAGEO]   " & vbCrLf
        queryString += "         	  ,Z.DESCR			AS ZONAGEOGRAFICADESCR    " & vbCrLf
        queryString += "         	  ,C.DBTS    " & vbCrLf
        queryString += "           FROM [FORNEC] AS C    " & vbCrLf
        queryString += "         		LEFT OUTER JOIN ZONAGEO AS Z    " & vbCrLf
        queryString += "         			ON C.ZONAGEO=Z.ZONA    " & vbCrLf
        queryString += "         		LEFT OUTER JOIN PAISES AS P    " & vbCrLf
        queryString += "         			ON C.PAIS=P.COD    " & vbCrLf
        queryString += "         		LEFT OUTER JOIN CODPOST AS T    " & vbCrLf
        queryString += "         			ON C.CDPOSTAL=T.COD    " & vbCrLf
        queryString += "         		LEFT OUTER JOIN CLFORN AS L    " & vbCrLf
        queryString += "         			ON C.CODIGO=L.CODIGO    " & vbCrLf
        ' The where and order fragments follow the customer-query rule: empty or Nothing omits the
        ' clause, and anything else is inserted as written. Column references must therefore go
        ' through C, Z, P, T or L.
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf

        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception

            Throw ex
        End Try
        Return ret
    End Function

#End Region
    '################### ARTIGOS ###################

#Region "ARTIGOS"

    ''' <summary>
    ''' Returns ARTIGOS rows (alias A) under a fixed set of output column names, with
    ''' ENCOMENDAMINIMA always 0. A positive NumElementos adds TOP(n); otherwise all matching rows
    ''' come back.
    ''' </summary>
    Public Shared Function ArtigosGenericQuery(where As String, order As String, NumElementos As Int32, Optional atr As Atributos = Atributos.TodosAtributos) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        If NumElementos <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & NumElementos & ") " & vbCrLf
        End If
        queryString += "          A.[CODIGO]			AS CODIGO " & vbCrLf
        queryString += "         ,A.[NOME]			AS NOME " & vbCrLf
        queryString += "         ,A.[IVA]			AS IVA " & vbCrLf
        queryString += "         ,A.[ARTSUBST]		AS ARTIGOSUBSTITUTO " & vbCrLf
        queryString += "   	    ,A.[CTRSTOCK]		AS CONTROLASTOCKS " & vbCrLf
        queryString += "   	    ,A.[DBTS]			AS DBTS " & vbCrLf
        queryString += "         ,A.[ARTOUDES]		AS DESCRITOR " & vbCrLf
        queryString += "   	    ,0				    AS ENCOMENDAMINIMA " & vbCrLf
        queryString += "   	    ,A.[GRUPO]		    AS GRUPO " & vbCrLf
        queryString += "   	    ,A.[FAMILIA]		AS FAMILIA " & vbCrLf
        queryString += "   	    ,A.[SUBFAMIL]		AS SUBFAMILIA " & vbCrLf
        queryString += "         ,A.[INACTIVO]		AS INACTIVO " & vbCrLf
        queryString += "   	    ,A.[OBSERV]			AS OBSERVACOES " & vbCrLf
        queryString += "   	    ,A.[PESO]			AS PESOBRUTO " & vbCrLf
        queryString += "   	    ,A.[PESOLIQ]		AS PESOLIQUIDO " & vbCrLf
        queryString += "         ,A.[VOLUME]			AS VOLUME " & vbCrLf
        queryString += "         ,A.[PVPCIVA]		AS PVP1COMIVA " & vbCrLf
        queryString += "         ,A.[PVPSIVA]		AS PVP1SEMIVA " & vbCrLf
        queryString += "         ,A.[PVALCIVA]		AS PVP2COMIVA " & vbCrLf
        queryString += "         ,A.[PVALSIVA]		AS PVP2SEMIVA " & vbCrLf
        queryString += "         ,A.[PVP3_COM_IVA]	AS PVP3COMIVA " & vbCrLf
        queryString += "         ,A.[PVP3_SEM_IVA]	AS PVP3SEMIVA " & vbCrLf
        ' STOCKDISPONIVEL here is taken from the article row itself, as STDISP minus STRESENC: 10
        ' and 3 give 7, and NULL in either gives NULL. The Velvano variant below computes it for
        ' one warehouse instead.
        queryString += "   	    ,A.[STDISP]-A.[STRESENC]			AS STOCKDISPONIVEL " & vbCrLf
        queryString += "         ,A.[TOTENCFO]		AS TOTALENCFORN " & vbCrLf
        queryString += "         ,A.[TOTENCCL]		AS TOTALENCCLI " & vbCrLf
        queryString += "         ,A.[ULTPRCOM]		AS ULTPRCOM		 " & vbCrLf
        queryString += "         ,A.[UNBASE]			AS UNIDADEBASE " & vbCrLf
        queryString += "         ,A.[UNEMB]			AS UNIDADEEMBALAGEM " & vbCrLf
        queryString += "         ,A.[MEDHOR] 		AS MEDHOR " & vbCrLf
        queryString += "         ,A.[MEDVERT]		AS MEDVERT " & vbCrLf
        queryString += "         ,A.[CODREF]		    AS CODREF		 " & vbCrLf
        queryString += "         ,A.[TMHOR]			AS TMHOR " & vbCrLf
        queryString += "         ,A.[TMVER]			AS TMVER " & vbCrLf
        queryString += "         ,A.[BLNOTAS]	    AS BLOCONOTAS    " & vbCrLf
        queryString += "         ,A.[WEB]		    AS WEB           " & vbCrLf
        queryString += "FROM     [ARTIGOS] AS A " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception

            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Same columns and TOP rule as ArtigosGenericQuery, except that STOCKDISPONIVEL comes from the
    ''' ARTARM row of the warehouse given in armazem.
    ''' </summary>
    Public Shared Function ArtigosGenericQueryVelvano(where As String, order As String, NumElementos As Int32, armazem As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        If NumElementos <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & NumElementos & ") " & vbCrLf
        End If
        queryString += "          A.[CODIGO]			AS CODIGO " & vbCrLf
        queryString += "         ,A.[NOME]			AS NOME " & vbCrLf
        queryString += "         ,A.[IVA]			AS IVA " & vbCrLf
        queryString += "         ,A.[ARTSUBST]		AS ARTIGOSUBSTITUTO " & vbCrLf
        queryString += "   	    ,A.[CTRSTOCK]		AS CONTROLASTOCKS " & vbCrLf
        queryString += "   	    ,A.[DBTS]			AS DBTS " & vbCrLf
        queryString += "         ,A.[ARTOUDES]		AS DESCRITOR " & vbCrLf
        queryString += "   	    ,0				    AS ENCOMENDAMINIMA " & vbCrLf
        queryString += "   	    ,A.[GRUPO]		    AS GRUPO " & vbCrLf
        queryString += "   	    ,A.[FAMILIA]		AS FAMILIA " & vbCrLf
        queryString += "   	    ,A.[SUBFAMIL]		AS SUBFAMILIA " & vbCrLf
        queryString += "         ,A.[INACTIVO]		AS INACTIVO " & vbCrLf
        queryString += "   	    ,A.[OBSERV]			AS OBSERVACOES " & vbCrLf
        queryString += "   	    ,A.[PESO]			AS PESOBRUTO " & vbCrLf
        queryString += "   	    ,A.[PESOLIQ]		AS PESOLIQUIDO " & vbCrLf
        queryString += "         ,A.[VOLUME]			AS VOLUME " & vbCrLf
        queryString += "         ,A.[PVPCIVA]		AS PVP1COMIVA " & vbCrLf
        queryString += "         ,A.[PVPSIVA]		AS PVP1SEMIVA " & vbCrLf
        queryString += "         ,A.[PVALCIVA]		AS PVP2COMIVA " & vbCrLf
        queryString += "         ,A.[PVALSIVA]		AS PVP2SEMIVA " & vbCrLf
        queryString += "         ,A.[PVP3_COM_IVA]	AS PVP3COMIVA " & vbCrLf
        queryString += "         ,A.[PVP3_SEM_IVA]	AS PVP3SEMIVA " & vbCrLf
        ' COALESCE turns a missing ARTARM row, or a NULL quantity, into 0. EXISTENC 12 and
        ' ARMENCCL 5 give 7, and an article with no row for the warehouse gives 0 - 0 = 0 rather
        ' than NULL.
        queryString += "   	    ,COALESCE(R.[EXISTENC],0)-COALESCE(R.[ARMENCCL],0)			AS STOCKDISPONIVEL " & vbCrLf
        queryString += "         ,A.[TOTENCFO]		AS TOTALENCFORN " & vbCrLf
        queryString += "         ,A.[TOTENCCL]		AS TOTALENCCLI " & vbCrLf
        queryString += "         ,A.[ULTPRCOM]		AS ULTPRCOM		 " & vbCrLf
        queryString += "         ,A.[UNBASE]			AS UNIDADEBASE " & vbCrLf
        queryString += "         ,A.[UNEMB]			AS UNIDADEEMBALAGEM " & vbCrLf
        queryString += "         ,A.[MEDHOR] 		AS MEDHOR " & vbCrLf
        queryString += "         ,A.[MEDVERT]		AS MEDVERT " & vbCrLf
        queryString += "         ,A.[CODREF]		    AS CODREF		 " & vbCrLf
        queryString += "         ,A.[TMHOR]			AS TMHOR " & vbCrLf
        queryString += "         ,A.[TMVER]			AS TMVER " & vbCrLf
        queryString += "         ,A.[BLNOTAS]	    AS BLOCONOTAS    " & vbCrLf
        queryString += "         ,A.[WEB]		    AS WEB           " & vbCrLf
        queryString += "FROM     [ARTIGOS] AS A " & vbCrLf
        queryString += "             LEFT OUTER JOIN [ARTARM] AS R " & vbCrLf
        ' The warehouse test sits in the ON clause, so it only decides which ARTARM row to attach;
        ' every article that passes the where filter is still returned. Moving the test to WHERE
        ' would drop articles that have no row for that warehouse.
        queryString += "                 ON R.ARTIGO = A.CODIGO  AND R.ARMAZEM=@armazem  " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@armazem", If(armazem, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception

            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Five-column article query (IVA, stock from the article row, FAMILIA, ARTOUDES as DESCRITOR,
    ''' INACTIVO) with no CODIGO column and no row limit. It is one of the methods that switches to
    ''' OleDb in ACC mode; both providers receive the same SQL text.
    ''' </summary>
    Public Shared Function ArtigosGenericQueryLight(where As String, order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT	  " & vbCrLf
        queryString += "			  A.[IVA]			            AS IVA   " & vbCrLf
        queryString += "			 ,A.[STDISP]-A.[STRESENC]	    AS STOCKDISPONIVEL   " & vbCrLf
        queryString += "			 ,A.[FAMILIA] 					AS FAMILIA   " & vbCrLf
        queryString += "			 ,A.[ARTOUDES]					AS DESCRITOR		   " & vbCrLf
        queryString += "			 ,A.[INACTIVO]				    AS INACTIVO			   " & vbCrLf
        queryString += "FROM      [ARTIGOS] AS A    " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            If mDbVersao = "ACC" Then
                Using c As New Data.OleDb.OleDbConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.OleDb.OleDbDataAdapter(queryString, c)
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            Else
                Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            End If
        Catch ex As Exception

            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Warehouse form of ArtigosGenericQueryLight. STOCKDISPONIVEL comes from the ARTARM row for
    ''' armazem, with the same COALESCE-to-zero rule as ArtigosGenericQueryVelvano. This method
    ''' always uses SqlClient.
    ''' </summary>
    Public Shared Function ArtigosGenericQueryLightVelvano(where As String, order As String, armazem As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT	  " & vbCrLf
        queryString += "			  A.[IVA]			            AS IVA   " & vbCrLf
        queryString += "   	     ,COALESCE(R.[EXISTENC],0)-COALESCE(R.[ARMENCCL],0)			AS STOCKDISPONIVEL " & vbCrLf
        queryString += "			 ,A.[FAMILIA] 					AS FAMILIA   " & vbCrLf
        queryString += "			 ,A.[ARTOUDES]					AS DESCRITOR		   " & vbCrLf
        queryString += "			 ,A.[INACTIVO]				    AS INACTIVO			   " & vbCrLf
        queryString += "FROM      [ARTIGOS] AS A    " & vbCrLf
        queryString += "             LEFT OUTER JOIN [ARTARM] AS R " & vbCrLf
        queryString += "                 ON R.ARTIGO = A.CODIGO  AND R.ARMAZEM=@armazem  " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@armazem", If(armazem, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception

            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns every ARTIGOS column as stored, with alias A available to the where and order
    ''' fragments. The column set follows the table definition, not a fixed list, so callers must
    ''' read columns by name.
    ''' </summary>
    Public Shared Function ArtigosGenericQueryAllFields(where As String, order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT	  * " & vbCrLf
        queryString += "FROM      [ARTIGOS] AS A    " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "ARTIGOS DBTS"
    ''' <summary>
    ''' Returns the highest dbts among ARTIGOS rows with ARTOUDES 0, WEB -1 and TAXA empty; no
    ''' qualifying rows leave a DBNull cell. DescritoresUltimoAlterado applies the same WEB and TAXA
    ''' tests with ARTOUDES not 0. Together the two split those rows by ARTOUDES, each returning its
    ''' own maximum, and rows with a NULL ARTOUDES fall into neither.
    ''' </summary>
    Public Shared Function ArtigosUltimoAlterado() As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT MAX(dbts) AS DBTS FROM [ARTIGOS] WHERE ARTOUDES=0 AND WEB=-1 AND TAXA=''  " & vbCrLf

        Try
            If mDbVersao = "ACC" Then
                Using c As New Data.OleDb.OleDbConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.OleDb.OleDbDataAdapter(queryString, c)
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            Else
                Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Counterpart to ArtigosUltimoAlterado for rows with ARTOUDES not 0. It branches on mDbVersao
    ''' the same way and returns one DBTS cell, which is DBNull when nothing qualifies.
    ''' </summary>
    Public Shared Function DescritoresUltimoAlterado() As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT MAX(dbts) AS DBTS FROM [ARTIGOS] WHERE ARTOUDES<>0 AND WEB=-1 AND TAXA=''  " & vbCrLf

        Try
            If mDbVersao = "ACC" Then
                Using c As New Data.OleDb.OleDbConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.OleDb.OleDbDataAdapter(queryString, c)
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            Else
                Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
#End Region

    ''' <summary>
    ''' Looks up UnitPrice in ItemSellingPrices for one item, size and price line. SizeId and
    ''' LinhaPrecos are integers written into the text, so 3 and 1 give "[SizeID] = 3 AND
    ''' [PriceLineID] = 1"; only the item code is a parameter. TOP 1 has no ORDER BY, so if several
    ''' rows match, which one comes back is not fixed. No match gives an empty table, so check
    ''' Rows.Count before reading.
    ''' </summary>
    Public Shared Function ArtigosPrecoVendaGet(Artigo As String, SizeId As Int32, LinhaPrecos As Int32) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT	  TOP 1                 " & vbCrLf
        queryString += "			  UnitPrice             " & vbCrLf
        queryString += "FROM       [ItemSellingPrices]   " & vbCrLf
        queryString += "WHERE      [ItemID] =@Artigo AND [SizeID] = " & SizeId & " AND [PriceLineID] = " & LinhaPrecos & " " & vbCrLf
        Try
            If mDbVersao = "ACC" Then
                Using c As New Data.OleDb.OleDbConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.OleDb.OleDbDataAdapter(queryString, c)
                        da.SelectCommand.Parameters.AddWithValue("@Artigo", If(Artigo, ""))
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            Else
                Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                        da.SelectCommand.Parameters.AddWithValue("@Artigo", If(Artigo, ""))
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            End If
        Catch ex As Exception

            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns Discount1, Discount2, Discount3 and PriceLineID for the eligible-item rows that
    ''' match a customer level and a family. CustomerLevel 0 always yields an empty table, since
    ''' DEI.CustomerLevel=0 and CustomerLevel&lt;&gt;0 can't both hold. The LEFT join keeps an
    ''' eligible row that has no definition, with all four values NULL.
    ''' </summary>
    Public Shared Function ArtigosPlanoDescontosGet(Familia As Int32, CustomerLevel As Int32) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT	  DD.Discount1             " & vbCrLf
        queryString += "			 ,DD.Discount2             " & vbCrLf
        queryString += "			 ,DD.Discount3             " & vbCrLf
        queryString += "			 ,DD.PriceLineID           " & vbCrLf
        ' The two FROM forms differ only in their parentheses: the ACC branch wraps the table and
        ' the join in brackets, while the SQL Server branch doesn't. The selected columns and the
        ' WHERE clause are shared.
        If mDbVersao <> "ACC" Then
            queryString += "  FROM  [DiscountEligibleItem] As DEI    " & vbCrLf
            queryString += "			LEFT OUTER JOIN [DiscountDefinition] AS DD    " & vbCrLf
            queryString += "			ON DEI.DiscountID= DD.DiscountId                 " & vbCrLf
        Else
            queryString += "  FROM  (([DiscountEligibleItem] As DEI)    " & vbCrLf
            queryString += "			LEFT OUTER JOIN [DiscountDefinition] AS DD    " & vbCrLf
            queryString += "			ON DEI.DiscountID= DD.DiscountId)                 " & vbCrLf

        End If
        ' Both integers go into the text directly: Familia 5 and CustomerLevel 2 produce "WHERE
        ' DEI.CustomerLevel=2 AND CustomerLevel<>0 AND DEI.FamilyID=5 ".
        queryString += "WHERE    DEI.CustomerLevel=" & CustomerLevel & " AND CustomerLevel<>0 AND DEI.FamilyID=" & Familia & " "
        Try
            If mDbVersao = "ACC" Then
                Using c As New Data.OleDb.OleDbConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.OleDb.OleDbDataAdapter(queryString, c)
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            Else
                Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                    c.Open()
                    Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                        da.Fill(ret)
                    End Using
                    c.Close()
                End Using
            End If
        Catch ex As Exception

            Throw ex
        End Try
        Return ret

    End Function

#Region "COMPONENTES"

    ''' <summary>
    ''' Returns all OPERAFAC columns plus STOCKDISPONIVEL, computed as STDISP minus STRESENC from
    ''' the ARTIGOS row whose CODIGO equals OPERAFAC.FACTOR. The LEFT join keeps components with no
    ''' matching article, with NULL stock. Where and order can name OPERAFAC directly and ARTIGOS
    ''' through alias A.
    ''' </summary>
    Public Shared Function ComponentesGenericQuery(where As String, order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT	 OPERAFAC.*, A.[STDISP]-A.[STRESENC] AS STOCKDISPONIVEL " & vbCrLf
        queryString += "FROM      [OPERAFAC]    " & vbCrLf
        queryString += "             LEFT OUTER JOIN ARTIGOS AS A " & vbCrLf
        queryString += "             ON A.CODIGO = OPERAFAC.FACTOR " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf

        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Warehouse variant in which alias A is ARTARM, not ARTIGOS, joined on ARTIGO = FACTOR for the
    ''' given armazem; stock is EXISTENC minus ARMENCCL. There is no COALESCE, so a component
    ''' without a row for that warehouse gets NULL stock, unlike the 0 from
    ''' ArtigosGenericQueryVelvano. A where fragment written for ComponentesGenericQuery that uses A
    ''' must be rewritten against ARTARM's columns.
    ''' </summary>
    Public Shared Function ComponentesGenericQueryVelvano(where As String, order As String, armazem As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT	 OPERAFAC.*, A.[EXISTENC]-A.[ARMENCCL] AS STOCKDISPONIVEL " & vbCrLf
        queryString += "FROM      [OPERAFAC]    " & vbCrLf
        queryString += "             LEFT OUTER JOIN ARTARM AS A " & vbCrLf
        queryString += "             ON A.ARTIGO = OPERAFAC.FACTOR AND A.ARMAZEM=@armazem  " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf

        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@armazem", If(armazem, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "EMPRESA"
    ''' <summary>
    ''' Returns the first PARAMAPL row with every column, or an empty table when PARAMAPL is empty.
    ''' TOP(1) has no ORDER BY, so if several rows exist, which one comes back is not fixed.
    ''' TxAdicionaisGenericQuery reads REGIVANC from this row.
    ''' </summary>
    Public Shared Function ParametrosEmpresaGet() As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT TOP(1) * FROM PARAMAPL " & vbCrLf

        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "FAMILIAS"
    ''' <summary>
    ''' Returns COD, DESCR, GRUPO, WEB and DBTS from FAMILIA. There is no alias, so where and order
    ''' use bare column names; a NumElementos above zero adds TOP(n).
    ''' </summary>
    Public Shared Function FamiliasGenericQuery(where As String, order As String, NumElementos As Int32, Optional atr As Atributos = Atributos.TodosAtributos) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        If NumElementos <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & NumElementos & ") " & vbCrLf
        End If
        queryString += "			  [COD]               " & vbCrLf
        queryString += "			 ,[DESCR]             " & vbCrLf
        queryString += "			 ,[GRUPO]             " & vbCrLf
        queryString += "			 ,[WEB]		          " & vbCrLf
        queryString += "			 ,[DBTS]			  " & vbCrLf
        queryString += "FROM      [FAMILIA]  " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
#End Region

#Region "TAXAS ADICIONAIS"

    ''' <summary>
    ''' Builds the article-tax query in two phases. First it reads PARAMAPL through
    ''' ParametrosEmpresaGet, on that method's own connection, to get REGIVANC. It then attaches
    ''' that RGIVA row to every article so that TAXAIVA can pick a rate. Extended adds descriptive
    ''' joins and text columns. The where and order fragments may use GR, FA, SF, TT, CA or NL only
    ''' when Extended is True, since those aliases exist only then.
    ''' </summary>
    Public Shared Function TxAdicionaisGenericQuery(where As String, order As String, NumElementos As Int32, Extended As Boolean) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        Dim dtParamEmp As New DataTable, regIVANC As String = String.Empty
        dtParamEmp = ParametrosEmpresaGet()
        ' With no PARAMAPL row, regIVANC keeps its initial value. NotNull maps a NULL REGIVANC the
        ' same way, so the @regIVANC parameter always receives a string.
        If dtParamEmp.Rows.Count > 0 Then
            Dim dr As DataRow = dtParamEmp.Rows(0)
            regIVANC = NotNull(dr("REGIVANC"), "")
        End If
        If NumElementos <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & NumElementos & ") " & vbCrLf
        End If
        queryString += "          AR.[CODIGO]                                " & vbCrLf
        queryString += "         ,AR.[NOME]                                  " & vbCrLf
        queryString += "         ,AR.[GRUPO]                                 " & vbCrLf
        queryString += "         ,AR.[FAMILIA]                               " & vbCrLf
        queryString += "         ,AR.[SUBFAMIL]                              " & vbCrLf
        queryString += "         ,AR.[MERC]			AS MERCADO              " & vbCrLf
        queryString += "         ,AR.[MOVIM]		    AS AREAS                " & vbCrLf
        queryString += "         ,AR.[PESOART]		AS USAPESOLIQUIDO       " & vbCrLf
        queryString += "         ,AR.[IMPRIME]		AS IMPRIMENODOC         " & vbCrLf
        queryString += "         ,AR.[TAXA]			AS TIPODETAXA           " & vbCrLf
        queryString += "         ,AR.[CATEGOR]		AS CATEGORIA            " & vbCrLf
        queryString += "         ,AR.[NIVEL]                                 " & vbCrLf
        queryString += "         ,AR.[TIPOCALC]		AS TIPODECALCULO        " & vbCrLf
        queryString += "         ,AR.[METODO]		AS METODODECALCULO      " & vbCrLf
        queryString += "         ,AR.[CALCUL]		AS INCIDENCIA           " & vbCrLf
        queryString += "         ,AR.[VLRKG]		    AS VALORKGOULT          " & vbCrLf
        queryString += "         ,AR.[PESO]			AS PESOOUVOLLIQUIDO     " & vbCrLf
        queryString += "         ,AR.[PRSTND]		AS VALORUNITARIO        " & vbCrLf
        queryString += "         ,AR.[ECOPERC]		AS PERCENTVALOR         " & vbCrLf
        queryString += "         ,AR.[IVA]			AS REGIMEIVA            " & vbCrLf
        ' TAXAIVA takes the RGIVA rate column whose number matches the article's IVA, so IVA 2
        ' gives RI.TX2. An IVA outside 1 to 4, or no matching RGIVA row, gives NULL, because the
        ' CASE has no ELSE.
        queryString += "         ,CASE                                       " & vbCrLf
        queryString += "           WHEN AR.[IVA]=1 THEN RI.TX1               " & vbCrLf
        queryString += "           WHEN AR.[IVA]=2 THEN RI.TX2               " & vbCrLf
        queryString += "           WHEN AR.[IVA]=3 THEN RI.TX3               " & vbCrLf
        queryString += "           WHEN AR.[IVA]=4 THEN RI.TX4               " & vbCrLf
        queryString += "          END                AS TAXAIVA              " & vbCrLf
        queryString += "         ,AR.[TPBEM]		    AS TIPODEBEM            " & vbCrLf
        queryString += "         ,AR.[CNVENDAS]		AS GRUPCONTABVENDAS     " & vbCrLf
        queryString += "         ,AR.[CNCOMPRA]		AS GRUPCONTABCOMPRAS    " & vbCrLf
        ' The Extended columns and the joins that feed them are added under the same flag in two
        ' separate places. A new column that needs another alias requires changes in both blocks.
        If Extended Then
            queryString += "         ,GR.DESCR			AS GRUPO_DESCR          " & vbCrLf
            queryString += "         ,FA.DESCR			AS FAMILIA_DESCR        " & vbCrLf
            queryString += "         ,SF.DESCR			AS SUBFAMIL_DESCR       " & vbCrLf
            ' The labels are fixed in the SQL. MERC -1 and 1 to 4 map to the listed texts, and any
            ' other value gets the unknown-market text. MOVIM 0 to 2 and TIPOECO 1 to 8 work the
            ' same way, each with its own fallback.
            queryString += "         ,CASE                                       " & vbCrLf
            queryString += "             WHEN MERC = -1	THEN 'Todos'            " & vbCrLf
            queryString += "             WHEN MERC =  1	THEN 'Nacional'         " & vbCrLf
            queryString += "             WHEN MERC =  2	THEN 'Intracomunitário' " & vbCrLf
            queryString += "             WHEN MERC =  3	THEN 'Outros'           " & vbCrLf
            queryString += "             WHEN MERC =  4	THEN 'Inversão de Sujeito Passivo' " & vbCrLf
            queryString += "             ELSE 'Mercado desconhecido'             " & vbCrLf
            queryString += "          END				AS MERCADO_DESCR	    " & vbCrLf
            queryString += "         ,CASE                                       " & vbCrLf
            queryString += "             WHEN MOVIM =  0	THEN 'Vendas e Compras' " & vbCrLf
            queryString += "             WHEN MOVIM =  1	THEN 'Só Vendas'        " & vbCrLf
            queryString += "             WHEN MOVIM =  2	THEN 'Só Compras'       " & vbCrLf
            queryString += "             ELSE 'Área desconhecida'                " & vbCrLf
            queryString += "          END				AS AREAS_DESCR	        " & vbCrLf
            queryString += "         ,TT.DESCRICA      AS TIPODETAXA_DESCR       " & vbCrLf
            queryString += "         ,TT.TIPOECO       AS TIPOTXCLASSIFICACAO    " & vbCrLf
            queryString += "         ,CASE  " & vbCrLf
            queryString += "             WHEN TT.TIPOECO =  1	THEN 'REEE'         " & vbCrLf
            queryString += "             WHEN TT.TIPOECO =  2	THEN 'Embalagens'   " & vbCrLf
            queryString += "             WHEN TT.TIPOECO =  3	THEN 'EcoPilhas'    " & vbCrLf
            queryString += "             WHEN TT.TIPOECO =  4	THEN 'EcoPneus'     " & vbCrLf
            queryString += "             WHEN TT.TIPOECO =  5	THEN 'Serviços'     " & vbCrLf
            queryString += "             WHEN TT.TIPOECO =  6	THEN 'Imposto'      " & vbCrLf
            queryString += "             WHEN TT.TIPOECO =  7	THEN 'Alcool'       " & vbCrLf
            queryString += "             WHEN TT.TIPOECO =  8	THEN 'Outros'       " & vbCrLf
            queryString += "             ELSE 'Classificação de Tipo de Taxa desconhecida' " & vbCrLf
            queryString += "          END  			AS TPTXCLASSIFICACAO_DESCR      " & vbCrLf
            queryString += "         ,CA.DESCRICA		AS CATEGORIA_DESCR          " & vbCrLf
            queryString += "         ,NL.DESCRICA		AS NIVEL_DESCR              " & vbCrLf
        End If
        queryString += "FROM     [ARTIGOS]  AS AR    " & vbCrLf
        ' The join condition uses only the parameter, not an article column, so the same RGIVA row
        ' attaches to every article. If several RGIVA rows shared that code, each article would
        ' appear once per row.
        queryString += "         LEFT OUTER JOIN RGIVA AS RI             " & vbCrLf
        queryString += "             ON RI.CODIGO = @regIVANC      " & vbCrLf
        If Extended Then
            queryString += "         LEFT OUTER JOIN [GRUPOS] AS GR         " & vbCrLf
            queryString += "             ON GR.COD=AR.GRUPO            " & vbCrLf
            queryString += "         LEFT OUTER JOIN [FAMILIA] AS FA        " & vbCrLf
            ' FAMILIA and SUBFAMIL are matched on their full key path of group, family and
            ' subfamily, so a family code reused under another group does not attach the wrong
            ' description.
            queryString += "             ON FA.COD=AR.FAMILIA And FA.GRUPO = AR.GRUPO         " & vbCrLf
            queryString += "         LEFT OUTER JOIN [SUBFAMIL] AS SF       " & vbCrLf
            queryString += "             ON SF.COD=AR.SUBFAMIL And SF.FAMILIA = AR.FAMILIA And SF.GRUPO = AR.GRUPO       " & vbCrLf
            queryString += "         LEFT OUTER JOIN [ECOTIPO] AS TT        " & vbCrLf
            queryString += "             ON TT.CODIGO=AR.TAXA          " & vbCrLf
            queryString += "         LEFT OUTER JOIN [ECOCATEG] AS CA       " & vbCrLf
            queryString += "             ON CA.CODIGO=AR.CATEGOR       " & vbCrLf
            queryString += "         LEFT OUTER JOIN [ECONIVEL] AS NL       " & vbCrLf
            queryString += "             ON NL.CODIGO=AR.NIVEL         " & vbCrLf
        End If
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf

        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@regIVANC", If(regIVANC, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns the seven ECOEXCEP columns listed. Where and order use bare column names, and a
    ''' NumElementos above zero adds TOP(n).
    ''' </summary>
    Public Shared Function TxAdicionaisExcepcoesGenericQuery(where As String, order As String, NumElementos As Int32) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        If NumElementos <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & NumElementos & ") " & vbCrLf
        End If
        queryString += "			  [GRUPO]       " & vbCrLf
        queryString += "			 ,[FAMILIA]     " & vbCrLf
        queryString += "			 ,[SUBFAM]      " & vbCrLf
        queryString += "			 ,[ARTIGO]      " & vbCrLf
        queryString += "			 ,[ECOVALOR]    " & vbCrLf
        queryString += "			 ,[QTDEXCEP]    " & vbCrLf
        queryString += "			 ,[NINCDECL]    " & vbCrLf
        queryString += "FROM      [ECOEXCEP]     " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns code and description from ECONIVEL, the table the Extended tax query joins as NL.
    ''' </summary>
    Public Shared Function TxAdicionaisNiveisGenericQuery(where As String, order As String, NumElementos As Int32) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        If NumElementos <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & NumElementos & ") " & vbCrLf
        End If
        queryString += "			  [CODIGO]      " & vbCrLf
        queryString += "			 ,[DESCRICA]    " & vbCrLf
        queryString += "FROM      [ECONIVEL]      " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns code, description and TIPOECO from ECOTIPO. TIPOECO is the value the Extended tax
    ''' query turns into a label.
    ''' </summary>
    Public Shared Function TxAdicionaisTiposGenericQuery(where As String, order As String, NumElementos As Int32) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        If NumElementos <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & NumElementos & ") " & vbCrLf
        End If
        queryString += "			  [CODIGO]      " & vbCrLf
        queryString += "			 ,[DESCRICA]    " & vbCrLf
        queryString += "			 ,[TIPOECO]     " & vbCrLf
        queryString += "FROM      [ECOTIPO]      " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns ECOTAXA, code and description from ECOCATEG. The Extended tax query joins this table
    ''' as CA on CODIGO alone.
    ''' </summary>
    Public Shared Function TxAdicionaisCategoriasGenericQuery(where As String, order As String, NumElementos As Int32) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        If NumElementos <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & NumElementos & ") " & vbCrLf
        End If
        queryString += "			  [ECOTAXA]     " & vbCrLf
        queryString += "			 ,[CODIGO]      " & vbCrLf
        queryString += "			 ,[DESCRICA]    " & vbCrLf
        queryString += "FROM      [ECOCATEG]     " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "Medidas-Tipos-Codigos"

    ''' <summary>
    ''' Returns CODTIPOM, CODMED and DESCRICA from MEDTAMCO, with the usual optional TOP, where and
    ''' order.
    ''' </summary>
    Public Shared Function ArtigosTiposMedidasGenericQuery(where As String, order As String, NumElementos As Int32) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        If NumElementos <= 0 Then
            queryString += "SELECT	  " & vbCrLf
        Else
            queryString += "SELECT	TOP(" & NumElementos & ") " & vbCrLf
        End If
        queryString += "          [CODTIPOM]     " & vbCrLf
        queryString += "         ,[CODMED]       " & vbCrLf
        queryString += "         ,[DESCRICA]     " & vbCrLf
        queryString += "FROM      [MEDTAMCO]     " & vbCrLf
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
#End Region

#Region "Artigos de uma Referencia"
    ''' <summary>
    ''' Lists the articles whose CODREF equals referencia, ordered by CODIGO, with their TMHOR,
    ''' TMVER, MEDHOR and MEDVERT columns. An unknown reference gives an empty table.
    ''' </summary>
    Public Shared Function ArtigosArtigosDaReferencia(referencia As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT   CODIGO, NOME, TMHOR, TMVER, MEDHOR, MEDVERT" & vbCrLf
        queryString += "FROM     [ARTIGOS]     " & vbCrLf
        queryString += "WHERE    (CODREF = @referencia)" & vbCrLf
        queryString += "ORDER BY CODIGO " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@referencia", If(referencia, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
#End Region

#Region "Documento"
    ''' <summary>
    ''' Returns the DOCGCCAB header with the highest ANO, and within that year the highest NNUMDOC,
    ''' for one TPDOC and SERIE. Because ANO sorts first, a header in year A+1 numbered 3 wins over
    ''' one in year A numbered 500. No header for the pair gives an empty table. ANO drives the
    ''' order but is not among the returned columns.
    ''' </summary>
    Public Shared Function DocGcCabMaisRecente(Tpdoc As String, Serie As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT     TOP (1)       " & vbCrLf
        queryString += "			  [TPDOC]       " & vbCrLf
        queryString += "			 ,[NNUMDOC]     " & vbCrLf
        queryString += "			 ,[DATA]		" & vbCrLf
        queryString += "			 ,[SERIE]		" & vbCrLf
        queryString += "FROM      [DOCGCCAB]     " & vbCrLf
        queryString += "WHERE     [TPDOC]=@Tpdoc AND SERIE =@Serie " & vbCrLf
        queryString += "ORDER BY  ANO DESC, NNUMDOC DESC " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@Tpdoc", If(Tpdoc, ""))
                    da.SelectCommand.Parameters.AddWithValue("@Serie", If(Serie, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
#End Region

#Region "Tipos de Documentos"

    ''' <summary>
    ''' Returns all TPDOC columns, filtered and sorted by the optional fragments. The two fixed
    ''' pieces carry no line break, so their trailing spaces are what keep "TPDOC" apart from an
    ''' appended WHERE or ORDER BY.
    ''' </summary>
    Public Shared Function TiposDocumentosGenericQuery(where As String, order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT   * "
        queryString += "FROM     TPDOC "
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "Velvano-ArtigosParaFabrico"
    ''' <summary>
    ''' Lists manufacturing lines from U_VELVOVO_DOCGCLIN (ULN) for ENC documents of series 1, dated
    ''' within a range, together with their document line (LIN) and header (CAB). Only ESTADO 1 is
    ''' selected. LinhasSatisfazer sets ESTADO to 2 or 3 whenever it records a quantity, so a line
    ''' leaves this list once any quantity is recorded. Dataini and Datafim must not be Nothing,
    ''' since Trim is called on them.
    ''' </summary>
    Public Shared Function ArtigosParaFabrico(Dataini As String, Datafim As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        Dim dIni As String = Dataini
        ' A blank start becomes "1900-01-01". A blank end becomes Now, turned into text in the
        ' current culture through IIf's Object result.
        dIni = IIf(dIni.Trim.Length = 0, "1900-01-01", dIni)
        Dim dFim As String = Datafim
        dFim = IIf(dFim.Trim.Length = 0, Now, dFim)
        ' Inputs longer than ten characters keep only their first ten, which must then hold the
        ' whole date. A time of day is appended so that the text parses as a DateTime below.
        dIni = If(dIni.Trim.Length > 10, dIni.Substring(0, 10), dIni) + " 00:00:00"
        dFim = If(dFim.Trim.Length > 10, dFim.Substring(0, 10), dFim) + " 23:59:59"
        ' CType parses with the current culture and throws InvalidCastException on text it can't
        ' read. The yyyy-MM-dd strings formatted from these values, not the inputs, are what reach
        ' the SQL.
        Dim dtIni As DateTime = CType(dIni, DateTime)
        Dim dtFim As DateTime = CType(dFim, DateTime)
        dIni = dtIni.ToString("yyyy-MM-dd")
        dFim = dtFim.ToString("yyyy-MM-dd")
        queryString += "SELECT    ULN.[TPDOCUM]  " & vbCrLf
        queryString += "			,ULN.[NNUMDOC]  " & vbCrLf
        queryString += "			,ULN.[NUMLINHA]  " & vbCrLf
        queryString += "			,ULN.[SERIE]  " & vbCrLf
        queryString += "			,ULN.[ANO]  " & vbCrLf
        queryString += "			,ULN.[QTAFABRICAR]  " & vbCrLf
        queryString += "			,LIN.ARTIGO   " & vbCrLf
        queryString += "			,LIN.PRUNIT   " & vbCrLf
        queryString += "			,LIN.[DATA]				As DATAPREVENTREGA  " & vbCrLf
        ' ENCOMENDA joins TPDOC, SERIE, NNUMDOC and ANO with dashes, so ENC, series 1, number 42
        ' and year Y give "ENC-1-42-Y". SERIE is concatenated directly with text, unlike NNUMDOC
        ' and ANO, which are converted first.
        queryString += "			,CAB.TPDOC + '-' + CAB.SERIE + '-' + CONVERT(NVARCHAR(5),CAB.NNUMDOC) + '-' + CONVERT(NVARCHAR(4),CAB.ANO)  AS ENCOMENDA  " & vbCrLf
        queryString += "			,0						AS TIPOENCOMENDA  " & vbCrLf
        queryString += "			,CAB.TERCEIRO			AS CODCLIENTE  " & vbCrLf
        queryString += "			,CAB.[DATA]				AS ENCDATA  " & vbCrLf
        queryString += "			,CAB.VNUMDOC			AS ENCREFCLIENTE  " & vbCrLf
        queryString += "			,CAB.DATENEW			AS ENCDATACRIACAO  " & vbCrLf
        queryString += "			,CAB.DATEUPD			AS ENCDATAALTERACAO  " & vbCrLf
        ' TIPOENCOMENDA is always 0. ENCANULADA is the header's NVIAS as stored, and the WHERE
        ' below keeps only NVIAS of 0 or more.
        queryString += "			,CAB.NVIAS			    AS ENCANULADA  " & vbCrLf
        queryString += "FROM		[U_VELVOVO_DOCGCLIN]	AS ULN  " & vbCrLf
        queryString += "				LEFT OUTER JOIN DOCGCLIN AS LIN  " & vbCrLf
        ' LIN and CAB are LEFT joins, but the WHERE tests LIN.LINANU, CAB.NVIAS and CAB.DATA,
        ' which are NULL for unmatched rows. Only ULN lines that have both a document line and a
        ' header therefore survive.
        queryString += "					ON ULN.TPDOCUM = LIN.TPDOCUM And ULN.NNUMDOC = LIN.NNUMDOC And ULN.SERIE = LIN.SERIE And ULN.ANO=LIN.ANO And ULN.NUMLINHA = LIN.NUMLINHA   " & vbCrLf
        queryString += "				LEFT OUTER JOIN DOCGCCAB AS CAB  " & vbCrLf
        queryString += "					ON ULN.TPDOCUM = CAB.TPDOC And ULN.NNUMDOC = CAB.NNUMDOC  And ULN.SERIE = CAB.SERIE And ULN.ANO=CAB.ANO    " & vbCrLf
        queryString += "WHERE		ULN.FABRICAR<>0 And ULN.ESTADO=1 And LIN.LINANU =0 And CAB.NVIAS >=0 AND CAB.DATA>='" + dIni + "' AND CAB.DATA <='" + dFim + "' AND ULN.TPDOCUM ='ENC' AND ULN.SERIE = 1" & vbCrLf
        ' Sorting by the document key and then the line number keeps each order's lines together
        ' and in sequence.
        queryString += "ORDER BY    ULN.TPDOCUM, ULN.SERIE, ULN.ANO, ULN.NNUMDOC, ULN.NUMLINHA   " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Finds the DOCGCLIN lines (C) whose origin fields ORANO, ORDOC, ORSERIE, ORNUM and ORLIN
    ''' point at a line (E) of the given document. EC and CC both join C's own header, so the NVIAS
    ''' test applies to that header. Numero and Ano are written into the text; Codigo and Serie are
    ''' parameters. Document lines that no other line points at drop out, because C's columns are
    ''' NULL for them and fail the WHERE.
    ''' </summary>
    Public Shared Function LinhasQueSatisfazem(Codigo As String, Numero As Integer, Serie As String, Ano As Integer) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT    C.[TPDOCUM]  " & vbCrLf
        queryString += "         ,C.[NNUMDOC]  " & vbCrLf
        queryString += "	        ,C.[SERIE]  " & vbCrLf
        queryString += "	        ,C.[ANO]  " & vbCrLf
        queryString += "         ,C.[NUMLINHA]  " & vbCrLf
        queryString += "         ,C.[ARTIGO]  " & vbCrLf
        queryString += "         ,C.[QUANT]  " & vbCrLf
        queryString += "         ,C.[DATA]  " & vbCrLf
        queryString += "         ,C.[ORLIN]  " & vbCrLf
        queryString += "FROM     [DOCGCLIN] As E  " & vbCrLf
        queryString += "             LEFT OUTER JOIN [DOCGCLIN] AS C  " & vbCrLf
        queryString += "                 On  C.[ORANO]=E.ANO   And C.[ORDOC]=E.TPDOCUM  And C.[ORSERIE]=E.SERIE  And C.[ORNUM] = E.NNUMDOC And C.[ORLIN]=E.NUMLINHA  " & vbCrLf
        queryString += "		        LEFT OUTER JOIN [DOCGCCAB] AS EC  " & vbCrLf
        queryString += "                 On C.[ANO]=EC.ANO   And C.TPDOCUM =EC.TPDOC And C.[SERIE]=EC.SERIE  And C.NNUMDOC  = EC.NNUMDOC   " & vbCrLf
        queryString += "		        LEFT OUTER JOIN [DOCGCCAB] AS CC  " & vbCrLf
        queryString += "                 On C.[ANO]=CC.ANO   And C.TPDOCUM =CC.TPDOC And C.[SERIE]=CC.SERIE  And C.NNUMDOC  = CC.NNUMDOC   " & vbCrLf
        queryString += "WHERE    (E.TPDOCUM =@Codigo AND E.NNUMDOC=" & Numero & " AND E.SERIE=@Serie AND E.ANO=" & Ano & " ) AND " & vbCrLf
        queryString += "         (EC.NVIAS >= 0 And CC.NVIAS >= 0) And  " & vbCrLf
        queryString += "         (E.LINANU = 0 And C.LINANU = 0)  " & vbCrLf
        queryString += "ORDER BY  C.TPDOCUM, C.SERIE, C.NNUMDOC, C.ANO, C.NUMLINHA  " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@Codigo", If(Codigo, ""))
                    da.SelectCommand.Parameters.AddWithValue("@Serie", If(Serie, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Records qnt against one order line in a single batch of three statements, in this order: 1.
    ''' add qnt to QTFABRICADA; 2. set ESTADO to 3 when QTFABRICADA has reached QTAFABRICAR, else 2,
    ''' using the value just updated; 3. lower DOCGCLIN.QUANT by qnt, floored at 0. For example,
    ''' QTFABRICADA 3, QTAFABRICAR 10, QUANT 5 and qnt 7.5 give QTFABRICADA 10.5, ESTADO 3 and QUANT
    ''' 0. Swapping the first two statements would compute ESTADO from the old quantity.
    ''' </summary>
    Public Shared Sub LinhasSatisfazer(tpdoc As String, Numdoc As Integer, Numlin As Integer, Serie As String, Ano As Integer, qnt As Double)
        Dim ret As New DataTable, queryString As String = String.Empty
        Dim dValue As String = String.Empty

        ' qnt is formatted in the current culture, so a decimal comma is replaced with a dot to
        ' form a SQL numeric literal, turning 2,5 into 2.5. Double.ToString adds no group
        ' separators, so no other comma can appear.
        dValue = qnt.ToString
        dValue = dValue.Replace(",", ".")
        queryString += "UPDATE [U_VELVOVO_DOCGCLIN]  SET [QTFABRICADA] = [QTFABRICADA] + " + dValue + " WHERE [TPDOCUM]=@tpdoc AND [NNUMDOC]=" & Numdoc & " AND [NUMLINHA]=" & Numlin & " AND [SERIE]=@Serie AND [ANO]=" & Ano & " " & vbCrLf
        queryString += "; " & vbCrLf
        queryString += "UPDATE [U_VELVOVO_DOCGCLIN]  SET [ESTADO] = (case when [QTFABRICADA]>=[QTAFABRICAR] then 3 else 2 end) WHERE [TPDOCUM]=@tpdoc AND [NNUMDOC]=" & Numdoc & " AND [NUMLINHA]=" & Numlin & " AND [SERIE]=@Serie AND [ANO]=" & Ano & " " & vbCrLf
        queryString += "; " & vbCrLf
        ' The CASE clamps QUANT at zero: QUANT 5 with qnt 2 gives 3, and with qnt 7.5 gives 0
        ' rather than -2.5.
        queryString += "UPDATE [DOCGCLIN]  SET [QUANT] =  (case when [QUANT]-" + dValue + " >=0 then [QUANT]-" + dValue + " else 0 end)  WHERE [TPDOCUM]=@tpdoc AND [NNUMDOC]=" & Numdoc & " AND [NUMLINHA]=" & Numlin & " AND [SERIE]=@Serie AND [ANO]=" & Ano & " " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                ' The batch runs through Fill, and none of its statements returns rows, so ret
                ' stays empty. No transaction wraps the batch here, so if a later statement fails,
                ' the earlier updates remain applied.
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@tpdoc", If(tpdoc, ""))
                    da.SelectCommand.Parameters.AddWithValue("@Serie", If(Serie, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the LOTEMOVS lot movements for one document, identified by type, number, series and
    ''' year, ordered by NUMLINHA so that each line's lots appear together. Numero and Ano go into
    ''' the text; Codigo and Serie are parameters.
    ''' </summary>
    Public Shared Function DocumentoLotesUsados(Codigo As String, Numero As Integer, Serie As String, Ano As Integer) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT    L.[ARMAZEM]  " & vbCrLf
        queryString += "         ,L.[ARTIGO]  " & vbCrLf
        queryString += "	        ,L.[CODLOT]  " & vbCrLf
        queryString += "	        ,L.[DATA]  " & vbCrLf
        queryString += "         ,L.[QUANT]  " & vbCrLf
        queryString += "         ,L.[NUMLINHA]  " & vbCrLf
        queryString += "         ,L.[VOSSLOTE]  " & vbCrLf
        queryString += "         ,L.[VALIDADE]  " & vbCrLf
        queryString += "FROM     [LOTEMOVS] AS L  " & vbCrLf
        queryString += "WHERE    (L.TPDOCUM =@Codigo AND L.NNUMDOC=" & Numero & " AND L.SERIE=@Serie AND L.ANO=" & Ano & " ) " & vbCrLf
        queryString += "ORDER BY  L.NUMLINHA  " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@Codigo", If(Codigo, ""))
                    da.SelectCommand.Parameters.AddWithValue("@Serie", If(Serie, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns MAXLOTE, the highest CODLOT in LOTEMOVS, as a single row. The cell is DBNull when
    ''' there are no movements.
    ''' </summary>
    Public Shared Function LotesMaxCodigo() As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty

        queryString += "SELECT max([CODLOT]) AS MAXLOTE FROM [LOTEMOVS]  " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "Modos de Expedição"
    ''' <summary>
    ''' Returns all EXPEDIR columns. The trailing spaces in the fixed pieces keep the table name
    ''' apart from an appended WHERE or ORDER BY.
    ''' </summary>
    Public Shared Function ModosExpedicaoGenericQuery(where As String, order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT   * "
        queryString += "FROM     EXPEDIR "
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function
#End Region
#Region "Meios de Pagamento"

    ''' <summary>
    ''' Reads MODOPGT in full, or filtered and sorted by the optional fragments, which use bare
    ''' column names.
    ''' </summary>
    Public Shared Function MeiosPagamentoGenericQuery(where As String, order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT   * "
        queryString += "FROM     MODOPGT "
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "Moradas Alternativas"

    ''' <summary>
    ''' Reads MORADAS in full or filtered. MoradasUpdate and MoradasDelete address a row by TPTERC,
    ''' TERCEIRO and CDMORADA, so those are the columns that single out one address.
    ''' </summary>
    Public Shared Function MoradasGenericQuery(where As String, order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT   * "
        queryString += "FROM     MORADAS "
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Inserts one MORADAS row from fifteen typed parameters. Each string parameter has an explicit
    ''' NVarChar size, and SqlClient cuts a longer input value to that size, so a 20-character
    ''' TERCEIRO is sent as its first 15. Unlike MoradasUpdate, arguments are not replaced with
    ''' empty strings. A Nothing value leaves the parameter's Value null, SqlClient does not send
    ''' such a parameter, and the statement then fails for a missing parameter.
    ''' </summary>
    Public Shared Sub MoradasInsert(TPTERC As Integer, TERCEIRO As String, TPMORADA As String, CONTACTO As String, MORADA As String, LOCAL As String, CDPOSTAL As String, TELEF As String, FAX As String, TELEX As String, PAÍS As String, DESCR As String, CDMORADA As String, CODEAN As String, MORADA2 As String)
        Dim ret As New DataTable, queryString As String = String.Empty
        Try
            queryString += "INSERT INTO [MORADAS] " & vbCrLf
            queryString += "      ([TPTERC] " & vbCrLf
            queryString += "      ,[TERCEIRO] " & vbCrLf
            queryString += "      ,[TPMORADA] " & vbCrLf
            queryString += "      ,[CONTACTO] " & vbCrLf
            queryString += "      ,[MORADA] " & vbCrLf
            queryString += "      ,[LOCAL] " & vbCrLf
            queryString += "      ,[CDPOSTAL] " & vbCrLf
            queryString += "      ,[TELEF] " & vbCrLf
            queryString += "      ,[FAX] " & vbCrLf
            queryString += "      ,[TELEX] " & vbCrLf
            queryString += "      ,[PAÍS] " & vbCrLf
            queryString += "      ,[DESCR] " & vbCrLf
            queryString += "      ,[CDMORADA] " & vbCrLf
            queryString += "      ,[CODEAN] " & vbCrLf
            queryString += "      ,[MORADA2]) " & vbCrLf
            queryString += "VALUES " & vbCrLf
            queryString += "      (@TPTERC " & vbCrLf
            queryString += "      ,@TERCEIRO " & vbCrLf
            queryString += "      ,@TPMORADA " & vbCrLf
            queryString += "      ,@CONTACTO " & vbCrLf
            queryString += "      ,@MORADA " & vbCrLf
            queryString += "      ,@LOCAL " & vbCrLf
            queryString += "      ,@CDPOSTAL " & vbCrLf
            queryString += "      ,@TELEF " & vbCrLf
            queryString += "      ,@FAX " & vbCrLf
            queryString += "      ,@TELEX" & vbCrLf
            queryString += "      ,@PAÍS " & vbCrLf
            queryString += "      ,@DESCR " & vbCrLf
            queryString += "      ,@CDMORADA " & vbCrLf
            queryString += "      ,@CODEAN " & vbCrLf
            queryString += "      ,@MORADA2) " & vbCrLf


            Using c As New System.Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                Using cmd As New System.Data.SqlClient.SqlCommand(queryString)
                    With cmd.Parameters
                        Dim p1 As New System.Data.SqlClient.SqlParameter
                        p1.ParameterName = "@TPTERC"
                        ' TPTERC is sent as SmallInt, so an Integer outside -32768 to 32767 fails
                        ' when the parameter value is converted.
                        p1.SqlDbType = System.Data.SqlDbType.SmallInt
                        p1.Value = TPTERC
                        .Add(p1)

                        Dim p2 As New System.Data.SqlClient.SqlParameter
                        p2.ParameterName = "@TERCEIRO"
                        p2.SqlDbType = System.Data.SqlDbType.NVarChar
                        p2.Size = 15
                        p2.Value = TERCEIRO
                        .Add(p2)

                        Dim p3 As New System.Data.SqlClient.SqlParameter
                        p3.ParameterName = "@TPMORADA"
                        p3.SqlDbType = System.Data.SqlDbType.NVarChar
                        p3.Size = 3
                        p3.Value = TPMORADA
                        .Add(p3)

                        Dim p4 As New System.Data.SqlClient.SqlParameter
                        p4.ParameterName = "@CONTACTO"
                        p4.SqlDbType = System.Data.SqlDbType.NVarChar
                        p4.Size = 25
                        p4.Value = CONTACTO
                        .Add(p4)

                        Dim p5 As New System.Data.SqlClient.SqlParameter
                        p5.ParameterName = "@MORADA"
                        p5.SqlDbType = System.Data.SqlDbType.NVarChar
                        p5.Size = 50
                        p5.Value = MORADA
                        .Add(p5)

                        Dim p6 As New System.Data.SqlClient.SqlParameter
                        p6.ParameterName = "@LOCAL"
                        p6.SqlDbType = System.Data.SqlDbType.NVarChar
                        p6.Size = 35
                        p6.Value = LOCAL
                        .Add(p6)

                        Dim p7 As New System.Data.SqlClient.SqlParameter
                        p7.ParameterName = "@CDPOSTAL"
                        p7.SqlDbType = System.Data.SqlDbType.NVarChar
                        p7.Size = 8
                        p7.Value = CDPOSTAL
                        .Add(p7)

                        Dim p8 As New System.Data.SqlClient.SqlParameter
                        p8.ParameterName = "@TELEF"
                        p8.SqlDbType = System.Data.SqlDbType.NVarChar
                        p8.Size = 15
                        p8.Value = TELEF
                        .Add(p8)

                        Dim p9 As New System.Data.SqlClient.SqlParameter
                        p9.ParameterName = "@FAX"
                        p9.SqlDbType = System.Data.SqlDbType.NVarChar
                        p9.Size = 15
                        p9.Value = FAX
                        .Add(p9)

                        Dim p10 As New System.Data.SqlClient.SqlParameter
                        p10.ParameterName = "@TELEX"
                        p10.SqlDbType = System.Data.SqlDbType.NVarChar
                        p10.Size = 15
                        p10.Value = TELEX
                        .Add(p10)

                        Dim p11 As New System.Data.SqlClient.SqlParameter
                        ' The parameter and column names keep the accented PAÍS spelling; the name
                        ' in the SQL text and the ParameterName must match exactly.
                        p11.ParameterName = "@PAÍS"
                        p11.SqlDbType = System.Data.SqlDbType.NVarChar
                        p11.Size = 3
                        p11.Value = PAÍS
                        .Add(p11)

                        Dim p12 As New System.Data.SqlClient.SqlParameter
                        p12.ParameterName = "@DESCR"
                        p12.SqlDbType = System.Data.SqlDbType.NVarChar
                        p12.Size = 50
                        p12.Value = DESCR
                        .Add(p12)

                        Dim p13 As New System.Data.SqlClient.SqlParameter
                        p13.ParameterName = "@CDMORADA"
                        p13.SqlDbType = System.Data.SqlDbType.NVarChar
                        p13.Size = 3
                        p13.Value = CDMORADA
                        .Add(p13)

                        Dim p14 As New System.Data.SqlClient.SqlParameter
                        p14.ParameterName = "@CODEAN"
                        p14.SqlDbType = System.Data.SqlDbType.NVarChar
                        p14.Size = 20
                        p14.Value = CODEAN
                        .Add(p14)

                        Dim p15 As New System.Data.SqlClient.SqlParameter
                        p15.ParameterName = "@MORADA2"
                        p15.SqlDbType = System.Data.SqlDbType.NVarChar
                        p15.Size = 50
                        p15.Value = MORADA2
                        .Add(p15)


                    End With
                    ' The command is created without a connection and attached here, before
                    ' opening; ExecuteNonQuery needs a connection that is both assigned and open.
                    cmd.Connection = c
                    c.Open()
                    cmd.ExecuteNonQuery()
                    c.Close()


                End Using
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites every field of the address identified by TPTERC, TERCEIRO and CDMORADA except
    ''' those three, which only locate the row. Nothing arguments are written as empty strings.
    ''' TPTERC enters the text through CStr, so 2 gives "[TPTERC]=2". A missing row means no change
    ''' and no error, since the affected count is not read.
    ''' </summary>
    Public Shared Sub MoradasUpdate(TPTERC As Integer, TERCEIRO As String, TPMORADA As String, CONTACTO As String, MORADA As String, LOCAL As String, CDPOSTAL As String, TELEF As String, FAX As String, TELEX As String, PAÍS As String, DESCR As String, CDMORADA As String, CODEAN As String, MORADA2 As String)
        Dim ret As New DataTable, queryString As String = String.Empty
        Try
            queryString += "UPDATE [MORADAS] " & vbCrLf
            queryString += "   SET [TPMORADA] =@TPMORADA " & vbCrLf
            queryString += "      ,[CONTACTO] =@CONTACTO  " & vbCrLf
            queryString += "      ,[MORADA] =@MORADA " & vbCrLf
            queryString += "      ,[LOCAL] =@LOCAL " & vbCrLf
            queryString += "      ,[CDPOSTAL] =@CDPOSTAL " & vbCrLf
            queryString += "      ,[TELEF] =@TELEF " & vbCrLf
            queryString += "      ,[FAX] =@FAX " & vbCrLf
            queryString += "      ,[TELEX] =@TELEX " & vbCrLf
            queryString += "      ,[PAÍS] =@PAÍS " & vbCrLf
            queryString += "      ,[DESCR] =@DESCR " & vbCrLf
            queryString += "      ,[CODEAN] =@CODEAN " & vbCrLf
            queryString += "      ,[MORADA2] =@MORADA2 " & vbCrLf
            queryString += "WHERE [TPTERC]=" + CStr(TPTERC) + " And [TERCEIRO] =@TERCEIRO AND [CDMORADA] =@CDMORADA " & vbCrLf

            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                Using cmd As New Data.SqlClient.SqlCommand(queryString)
                    cmd.Parameters.AddWithValue("@TPMORADA", If(TPMORADA, ""))
                    cmd.Parameters.AddWithValue("@CONTACTO", If(CONTACTO, ""))
                    cmd.Parameters.AddWithValue("@MORADA", If(MORADA, ""))
                    cmd.Parameters.AddWithValue("@LOCAL", If(LOCAL, ""))
                    cmd.Parameters.AddWithValue("@CDPOSTAL", If(CDPOSTAL, ""))
                    cmd.Parameters.AddWithValue("@TELEF", If(TELEF, ""))
                    cmd.Parameters.AddWithValue("@FAX", If(FAX, ""))
                    cmd.Parameters.AddWithValue("@TELEX", If(TELEX, ""))
                    cmd.Parameters.AddWithValue("@PAÍS", If(PAÍS, ""))
                    cmd.Parameters.AddWithValue("@DESCR", If(DESCR, ""))
                    cmd.Parameters.AddWithValue("@CODEAN", If(CODEAN, ""))
                    cmd.Parameters.AddWithValue("@MORADA2", If(MORADA2, ""))
                    cmd.Parameters.AddWithValue("@TERCEIRO", If(TERCEIRO, ""))
                    cmd.Parameters.AddWithValue("@CDMORADA", If(CDMORADA, ""))
                    cmd.Connection = c
                    c.Open()
                    cmd.ExecuteNonQuery()
                    c.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the address with the given TPTERC, TERCEIRO and CDMORADA, the same key MoradasUpdate
    ''' uses. A Nothing TERCEIRO or CDMORADA is matched as an empty string, and a missing row is not
    ''' reported.
    ''' </summary>
    Public Shared Sub MoradasDelete(TPTERC As Integer, TERCEIRO As String, CDMORADA As String)
        Dim ret As New DataTable, queryString As String = String.Empty
        Try
            queryString += "DELETE FROM [MORADAS] " & vbCrLf
            queryString += "WHERE [TPTERC]=" + CStr(TPTERC) + " AND [TERCEIRO] =@TERCEIRO AND [CDMORADA] =@CDMORADA " & vbCrLf

            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                Using cmd As New Data.SqlClient.SqlCommand(queryString)
                    cmd.Parameters.AddWithValue("@TERCEIRO", If(TERCEIRO, ""))
                    cmd.Parameters.AddWithValue("@CDMORADA", If(CDMORADA, ""))
                    cmd.Connection = c
                    c.Open()
                    cmd.ExecuteNonQuery()
                    c.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region
#Region "Tipos de Morada"

    ''' <summary>
    ''' Reads TPMORADA, the address-type table whose CODIGO the insert below sends as at most three
    ''' characters.
    ''' </summary>
    Public Shared Function TiposMoradaGenericQuery(where As String, order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT   * "
        queryString += "FROM     TPMORADA "
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Adds an address type with CODIGO sized 3 and DESCRICA sized 50; longer values are cut to
    ''' those sizes before sending. A Nothing argument is not replaced here, unlike in
    ''' TiposMoradaUpdate.
    ''' </summary>
    Public Shared Sub TiposMoradaInsert(CODIGO As String, DESCRICA As String)
        Dim ret As New DataTable, queryString As String = String.Empty
        Try
            queryString += "INSERT INTO [TPMORADA] " & vbCrLf
            queryString += "      ([CODIGO] " & vbCrLf
            queryString += "      ,[DESCRICA]) " & vbCrLf
            queryString += "VALUES " & vbCrLf
            queryString += "      (@CODIGO " & vbCrLf
            queryString += "      ,@DESCRICA) " & vbCrLf

            Using c As New System.Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                Using cmd As New System.Data.SqlClient.SqlCommand(queryString)
                    With cmd.Parameters
                        Dim p1 As New System.Data.SqlClient.SqlParameter
                        p1.ParameterName = "@CODIGO"
                        p1.SqlDbType = System.Data.SqlDbType.NVarChar
                        p1.Size = 3
                        p1.Value = CODIGO
                        .Add(p1)

                        Dim p2 As New System.Data.SqlClient.SqlParameter
                        p2.ParameterName = "@DESCRICA"
                        p2.SqlDbType = System.Data.SqlDbType.NVarChar
                        p2.Size = 50
                        p2.Value = DESCRICA
                        .Add(p2)

                    End With
                    cmd.Connection = c
                    c.Open()
                    cmd.ExecuteNonQuery()
                    c.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Changes the description of the type with the given CODIGO; the code itself is never changed
    ''' here. Nothing arguments become empty strings.
    ''' </summary>
    Public Shared Sub TiposMoradaUpdate(CODIGO As String, DESCRICA As String)
        Dim ret As New DataTable, queryString As String = String.Empty
        Try
            queryString += "UPDATE [TPMORADA] " & vbCrLf
            queryString += "   SET [DESCRICA] =@DESCRICA " & vbCrLf
            queryString += "WHERE [CODIGO]=@CODIGO " & vbCrLf

            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                Using cmd As New Data.SqlClient.SqlCommand(queryString)
                    cmd.Parameters.AddWithValue("@DESCRICA", If(DESCRICA, ""))
                    cmd.Parameters.AddWithValue("@CODIGO", If(CODIGO, ""))
                    cmd.Connection = c
                    c.Open()
                    cmd.ExecuteNonQuery()
                    c.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the type with the given CODIGO. This method does not check whether any MORADAS row
    ''' uses the code.
    ''' </summary>
    Public Shared Sub TiposMoradaDelete(CODIGO As String)
        Dim ret As New DataTable, queryString As String = String.Empty
        Try
            queryString += "DELETE FROM [TPMORADA] " & vbCrLf
            queryString += "WHERE [CODIGO]=@CODIGO " & vbCrLf

            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                Using cmd As New Data.SqlClient.SqlCommand(queryString)
                    cmd.Parameters.AddWithValue("@CODIGO", If(CODIGO, ""))
                    cmd.Connection = c
                    c.Open()
                    cmd.ExecuteNonQuery()
                    c.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region
#Region "Regimes de IVA"

    ''' <summary>
    ''' Reads RGIVA, the table whose TX1 to TX4 columns TxAdicionaisGenericQuery picks from
    ''' according to an article's IVA.
    ''' </summary>
    Public Shared Function RegimesIvaGenericQuery(where As String, order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT   * "
        queryString += "FROM     RGIVA "
        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region
#Region "Tabelas Livres"

    ''' <summary>
    ''' Selects from one of the TABLIVnn tables, with a two-digit suffix built from TabNum. Str(3)
    ''' gives " 3" with a sign space, Trim leaves "3", the "0" prefix makes "03", and Right keeps
    ''' two characters, so 3 gives TABLIV03 and 12 gives TABLIV12. Only 0 to 99 map one-to-one: 123
    ''' gives TABLIV23, and -5 gives TABLIV-5.
    ''' </summary>
    Public Shared Function TabelasLivresGenericQuery(TabNum As Integer, where As String, order As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT   * "
        queryString += "FROM     TABLIV" + Right("0" + Trim(Str(TabNum)), 2) + " "

        queryString = queryString & IIf(where = "", "", "WHERE " + where) & vbCrLf
        queryString = queryString & IIf(order = "", "", "ORDER BY " + order) & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "DASHBOARD"

    ''' <summary>
    ''' Totals one customer's pending amounts per carteira, over PENDENTE rows with TPTERC 2 and
    ''' VLPENDE above zero. Each amount is signed by 2*ABS(DEBCRED-TPTERC)-1, which with TPTERC 2 is
    ''' -1 for DEBCRED 2 and +1 for DEBCRED 1. So 100 with DEBCRED 1 and 40 with DEBCRED 2 under the
    ''' same TPCNT total 60. A TPCNT with no CARTEIRA row still appears, with CARTEIRA NULL; no
    ''' pending rows give an empty table.
    ''' </summary>
    Public Shared Function PendentesCliente(sCliCod As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT    " & vbCrLf
        queryString += "          CT.DESCRI          AS CARTEIRA " & vbCrLf
        queryString += "         ,SUM(PE.VLPENDE*(2*ABS(PE.DEBCRED-PE.TPTERC)-1)) TOTAL " & vbCrLf
        queryString += "FROM     PENDENTE  AS PE " & vbCrLf
        queryString += "             LEFT OUTER JOIN CARTEIRA AS CT " & vbCrLf
        queryString += "                 ON PE.TPCNT = CT.CODIGO" & vbCrLf
        queryString += "WHERE    (PE.TPTERC = 2 AND PE.TERCEIRO =@sCliCod AND PE.VLPENDE > 0 ) " & vbCrLf
        queryString += "GROUP BY PE.TPCNT, CT.DESCRI   " & vbCrLf
        queryString += "ORDER BY PE.TPCNT  " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@sCliCod", If(sCliCod, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "DOCS-ENC_CLIENTE_ARTIGO"

    ''' <summary>
    ''' Lists lines for one article from documents with AREAG 2 and TPTERC 2, newest DATA first.
    ''' Headers with NVIAS -1 and lines with QUANT of 0 or less are excluded. The inner joins
    ''' require a CLIENTES row for the header's TERCEIRO and a TERCVDI row for the document, so
    ''' documents lacking either are left out. CLINOME comes from TERCVDI, and is empty when its
    ''' NOME is NULL.
    ''' </summary>
    Public Shared Function LinhasEncomendasClienteArtigo(topEncomendas As Integer, sector As String, artcod As String) As DataTable
        '----------------------------------------------------------------------------
        'Encomendas realizados por um determinado cliente
        '----------------------------------------------------------------------------
        Dim ret As New DataTable, queryString As String = String.Empty
        ' Only exactly 0 means no limit here; any other value is written into TOP as is. With the
        ' DATA DESC order, a positive n returns the n most recent lines.
        If topEncomendas = 0 Then
            queryString += "SELECT    " & vbCrLf
        Else
            queryString += "SELECT   TOP (" & topEncomendas.ToString & ") " & vbCrLf
        End If
        queryString += "          CB.TPDOC " & vbCrLf
        queryString += "         ,CB.SERIE " & vbCrLf
        queryString += "         ,CB.NNUMDOC " & vbCrLf
        queryString += "         ,CB.ANO " & vbCrLf
        queryString += "         ,CB.DATA " & vbCrLf
        queryString += "         ,LN.NUMLINHA " & vbCrLf
        queryString += "         ,CB.TERCEIRO                AS CLICODIGO" & vbCrLf
        queryString += "         ,COALESCE(TV.NOME,'')       AS CLINOME " & vbCrLf
        queryString += "         ,LN.QUANT " & vbCrLf
        queryString += "         ,LN.QTDRES   " & vbCrLf
        queryString += "FROM     DOCGCLIN  AS LN " & vbCrLf
        queryString += "             INNER JOIN DOCGCCAB AS CB " & vbCrLf
        queryString += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" & vbCrLf
        queryString += "             INNER JOIN CLIENTES AS CL " & vbCrLf
        queryString += "                 ON CL.CODIGO = CB.TERCEIRO " & vbCrLf
        queryString += "             INNER JOIN TERCVDI AS TV " & vbCrLf
        queryString += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbCrLf
        queryString += "WHERE    (CB.AREAG = 2 AND CB.TPTERC = 2 ) AND ( CB.NVIAS <> -1 ) " & vbCrLf
        queryString += "         AND  " & vbCrLf
        queryString += "         (LN.QUANT > 0 ) AND (LN.ARTIGO = @artcod ) " & vbCrLf
        ' sector must not be Nothing, since its Length is read, and an empty sector omits the
        ' test. @sector is added to the command either way, and SQL Server accepts a declared
        ' parameter that the text does not use.
        If sector.Length > 0 Then queryString += "      AND (CB.SECTOR =@sector )  " & vbCrLf
        queryString += "ORDER BY CB.DATA DESC  " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@artcod", If(artcod, ""))
                    da.SelectCommand.Parameters.AddWithValue("@sector", If(sector, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Supplier side of the previous query: TPTERC 1, an inner join with FORNEC for the name, and
    ''' no TERCVDI join or QTDRES column. The TOP, sector and ordering rules are the same.
    ''' </summary>
    Public Shared Function LinhasEncomendasFornecedorArtigo(topEncomendas As Integer, sector As String, artcod As String) As DataTable
        '----------------------------------------------------------------------------
        'Encomendas realizados a um determinado fornecedor
        '----------------------------------------------------------------------------
        Dim ret As New DataTable, queryString As String = String.Empty
        If topEncomendas = 0 Then
            queryString += "SELECT    " & vbCrLf
        Else
            queryString += "SELECT   TOP (" & topEncomendas.ToString & ") " & vbCrLf
        End If
        queryString += "          CB.TPDOC " & vbCrLf
        queryString += "         ,CB.SERIE " & vbCrLf
        queryString += "         ,CB.NNUMDOC " & vbCrLf
        queryString += "         ,CB.ANO " & vbCrLf
        queryString += "         ,CB.DATA " & vbCrLf
        queryString += "         ,LN.NUMLINHA " & vbCrLf
        queryString += "         ,CB.TERCEIRO                AS FORCODIGO" & vbCrLf
        queryString += "         ,FO.NOME                    AS FORNOME " & vbCrLf
        queryString += "         ,LN.QUANT " & vbCrLf
        queryString += "FROM     DOCGCLIN  AS LN " & vbCrLf
        queryString += "             INNER JOIN DOCGCCAB AS CB " & vbCrLf
        queryString += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" & vbCrLf
        queryString += "             INNER JOIN FORNEC AS FO " & vbCrLf
        queryString += "                 ON FO.CODIGO = CB.TERCEIRO " & vbCrLf
        queryString += "WHERE    (CB.AREAG = 2 AND CB.TPTERC = 1 ) AND ( CB.NVIAS <> -1 ) " & vbCrLf
        queryString += "         AND  " & vbCrLf
        queryString += "         (LN.QUANT > 0 ) AND (LN.ARTIGO = @artcod ) " & vbCrLf
        If sector.Length > 0 Then queryString += "      AND (CB.SECTOR =@sector )  " & vbCrLf
        queryString += "ORDER BY CB.DATA DESC  " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@artcod", If(artcod, ""))
                    da.SelectCommand.Parameters.AddWithValue("@sector", If(sector, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Purchase lines for one article. Headers must have AREAG 4, TPTERC 1, NATCONTA 1, SINALCT 2,
    ''' TPOPER 1 and NVIAS other than -1, and a FORNEC row must exist for the supplier. VNUMDOC is
    ''' added to the supplier-order columns, and topCompras and sector follow the same rules as in
    ''' the order queries.
    ''' </summary>
    Public Shared Function LinhasCompraArtigo(topCompras As Integer, sector As String, artcod As String) As DataTable
        '----------------------------------------------------------------------------
        'Compras realizados de um determinado artigo
        '----------------------------------------------------------------------------
        Dim ret As New DataTable, queryString As String = String.Empty
        If topCompras = 0 Then
            queryString += "SELECT    " & vbCrLf
        Else
            queryString += "SELECT   TOP (" & topCompras.ToString & ") " & vbCrLf
        End If
        queryString += "          CB.TPDOC " & vbCrLf
        queryString += "         ,CB.SERIE " & vbCrLf
        queryString += "         ,CB.NNUMDOC " & vbCrLf
        queryString += "         ,CB.ANO " & vbCrLf
        queryString += "         ,CB.DATA " & vbCrLf
        queryString += "         ,LN.NUMLINHA " & vbCrLf
        queryString += "         ,CB.TERCEIRO                AS FORCODIGO" & vbCrLf
        queryString += "         ,FO.NOME                    AS FORNOME " & vbCrLf
        queryString += "         ,CB.VNUMDOC     " & vbCrLf
        queryString += "         ,LN.QUANT " & vbCrLf
        queryString += "FROM     DOCGCLIN  AS LN " & vbCrLf
        queryString += "             INNER JOIN DOCGCCAB AS CB " & vbCrLf
        queryString += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" & vbCrLf
        queryString += "             INNER JOIN FORNEC AS FO " & vbCrLf
        queryString += "                 ON FO.CODIGO = CB.TERCEIRO " & vbCrLf
        queryString += "WHERE    (CB.AREAG = 4 AND CB.TPTERC = 1 AND CB.NATCONTA = 1 AND CB.SINALCT = 2 AND CB.TPOPER = 1) AND ( CB.NVIAS <> -1 ) " & vbCrLf
        queryString += "         AND  " & vbCrLf
        queryString += "         (LN.QUANT > 0 ) AND (LN.ARTIGO = @artcod )  " & vbCrLf
        If sector.Length > 0 Then queryString += "      AND (CB.SECTOR = @sector )  " & vbCrLf
        queryString += "ORDER BY CB.DATA DESC  " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@artcod", If(artcod, ""))
                    da.SelectCommand.Parameters.AddWithValue("@sector", If(sector, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "DOCS-VENDAS_CLIENTE_ARTIGO"

    ''' <summary>
    ''' Sales lines matching optional patterns, newest first, from headers with AREAG 4, TPTERC 2,
    ''' NATCONTA 1, SINALCT 1 and TPOPER 2, joined to CLIENTES and TERCVDI as in the customer order
    ''' query. Each non-empty filter adds a LIKE test, so the caller supplies any wildcards: artcod
    ''' "AB%" matches codes starting with AB, while "AB" alone matches only AB. All five strings
    ''' must be non-Nothing, because their Length is read.
    ''' </summary>
    Public Shared Function LinhasVendaCliente(topvendas As Integer, sector As String, nif As String, codcli As String, artcod As String, artdescr As String) As DataTable
        '----------------------------------------------------------------------------
        'Vendas realizados a um determinado cliente de produtos que obedeçam a um criterio
        '----------------------------------------------------------------------------
        Dim ret As New DataTable, queryString As String = String.Empty
        If topvendas = 0 Then
            queryString += "SELECT    " & vbCrLf
        Else
            queryString += "SELECT   TOP (" & topvendas.ToString & ") " & vbCrLf
        End If
        queryString += "          CB.TPDOC " & vbCrLf
        queryString += "         ,CB.SERIE " & vbCrLf
        queryString += "         ,CB.NNUMDOC " & vbCrLf
        queryString += "         ,CB.ANO " & vbCrLf
        queryString += "         ,CB.DATA " & vbCrLf
        queryString += "         ,LN.NUMLINHA " & vbCrLf
        queryString += "         ,CB.TERCEIRO                AS CLICODIGO" & vbCrLf
        queryString += "         ,COALESCE(TV.NOME,'')       AS CLINOME " & vbCrLf
        queryString += "         ,LN.ARTIGO                  AS ARTCODIGO " & vbCrLf
        queryString += "         ,LN.DESCR                   AS ARTDESCR " & vbCrLf
        queryString += "         ,LN.QUANT " & vbCrLf
        queryString += "         ,LN.PRUNIT   " & vbCrLf
        queryString += "         ,LN.DESCONTO  " & vbCrLf
        ' PRUNITLIQ is the line value per unit, rounded to two places, so VALOR 100 and QUANT 3
        ' give 33.33. Only lines with QUANT above zero are selected below.
        queryString += "         ,ROUND(LN.VALOR/LN.QUANT,2) AS PRUNITLIQ " & vbCrLf
        queryString += "         ,LN.VALOR " & vbCrLf
        queryString += "FROM     DOCGCLIN  AS LN " & vbCrLf
        queryString += "             INNER JOIN DOCGCCAB AS CB " & vbCrLf
        queryString += "                 ON LN.TPDOCUM = CB.TPDOC AND LN.SERIE = CB.SERIE AND LN.ANO = CB.ANO AND LN.NNUMDOC = CB.NNUMDOC" & vbCrLf
        queryString += "             INNER JOIN CLIENTES AS CL " & vbCrLf
        queryString += "                 ON CL.CODIGO = CB.TERCEIRO " & vbCrLf
        queryString += "             INNER JOIN TERCVDI AS TV " & vbCrLf
        queryString += "                 ON TV.TPDOC = CB.TPDOC AND TV.SERIE = CB.SERIE AND TV.ANO = CB.ANO AND TV.NUMDOC = CB.NNUMDOC" & vbCrLf
        queryString += "WHERE    (CB.AREAG = 4 AND CB.TPTERC = 2 AND CB.NATCONTA = 1 AND CB.SINALCT = 1 AND CB.TPOPER = 2) " & vbCrLf
        queryString += "         AND  " & vbCrLf
        queryString += "         (LN.QUANT > 0 )  " & vbCrLf
        If artcod.Length > 0 Then queryString += "      AND (LN.ARTIGO LIKE @artcod )  " & vbCrLf
        If artdescr.Length > 0 Then queryString += "      AND (LN.DESCR LIKE @artdescr )  " & vbCrLf
        If codcli.Length > 0 Then queryString += "      AND (CB.TERCEIRO LIKE @codcli )  " & vbCrLf
        If nif.Length > 0 Then queryString += "      AND (CB.NCONTRIB LIKE @nif )  " & vbCrLf
        If sector.Length > 0 Then queryString += "      AND (CB.SECTOR =@sector )  " & vbCrLf
        queryString += "ORDER BY CB.DATA DESC  " & vbCrLf
        Try
            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@artcod", If(artcod, ""))
                    da.SelectCommand.Parameters.AddWithValue("@artdescr", If(artdescr, ""))
                    da.SelectCommand.Parameters.AddWithValue("@codcli", If(codcli, ""))
                    da.SelectCommand.Parameters.AddWithValue("@nif", If(nif, ""))
                    da.SelectCommand.Parameters.AddWithValue("@sector", If(sector, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

#End Region

#Region "ARTIGOS-ARMAZENS"

    ''' <summary>
    ''' Returns one row per ARTARM record of the article, ordered by ARMAZEM. DISPONIVEL is EXISTENC
    ''' minus STRESENC. PRAZO is (EXISTENC-STRESENC)-(ARMENCCL-STRESENC)+ARMENCFO; the STRESENC
    ''' terms cancel, leaving EXISTENC-ARMENCCL+ARMENCFO. For example, EXISTENC 20, STRESENC 4,
    ''' ARMENCCL 10 and ARMENCFO 6 give DISPONIVEL 16 and PRAZO 16. A NULL in any term makes that
    ''' column NULL.
    ''' </summary>
    Public Shared Function ExistenciasNosArmazens(artcod As String) As DataTable
        Dim ret As New DataTable, queryString As String = String.Empty
        queryString += "SELECT    " & vbCrLf
        queryString += "          ARMAZEM " & vbCrLf
        queryString += "         ,EXISTENC " & vbCrLf
        queryString += "         ,STRESENC " & vbCrLf
        queryString += "         ,EXISTENC-STRESENC AS DISPONIVEL " & vbCrLf
        queryString += "         ,ARMENCCL " & vbCrLf
        queryString += "         ,ARMENCFO " & vbCrLf
        queryString += "         ,(EXISTENC-STRESENC)-(ARMENCCL-STRESENC)+ARMENCFO AS PRAZO" & vbCrLf
        queryString += "FROM     ARTARM  " & vbCrLf
        queryString += "WHERE    ARTIGO=@artcod " & vbCrLf
        queryString += "ORDER BY ARMAZEM " & vbCrLf


        Try

            Using c As New Data.SqlClient.SqlConnection(DbSysBuildConnectionString())
                c.Open()
                Using da As New Data.SqlClient.SqlDataAdapter(queryString, c)
                    da.SelectCommand.Parameters.AddWithValue("@artcod", If(artcod, ""))
                    da.Fill(ret)
                End Using
                c.Close()
            End Using


        Catch ex As Exception
            Throw ex
        End Try

        Return ret

    End Function

#End Region


    Public Shared Sub Log(sFile As String, sTxt As String)

    End Sub
End Class
