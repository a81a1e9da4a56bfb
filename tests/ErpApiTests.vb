Imports cydeLia
Imports lorreTia
Imports Xunit

Public Class ErpApiTests

    <Fact>
    Public Sub AWrongLoginWithoutAlternativeFailsWithTheDiagnosticMessage()
        StandIn.Connection()
        ' Absolute folders: Mono maps the backslash the connector appends only in absolute paths
        ' when it checks that a file exists.
        Dim log As String = IO.Path.GetFullPath("run/erp")
        Dim ini As String = IO.Path.GetFullPath("stubs/ErpComApi/config")
        Using api As New SbsApi(log, "")
            Dim r As SbsResult = api.Inicializar(ini, log, "DEMO", "WEB", "errada", "", "")
            Assert.Equal(EnumResultType.error, r.Type)
            Assert.Contains("Utilizador WEB ou palavra-passe inválidos.", r.Message)
        End Using
        Using api As New SbsApi(log, "")
            Dim r As SbsResult = api.Inicializar(ini, log, "DEMO", "WEB", "errada", "ADMIN", "admin2026")
            Assert.Equal(EnumResultType.warning, r.Type)
            Assert.Contains("OK 2ª tentativa", r.Message)
        End Using
    End Sub

End Class
