Imports cydeLia
Imports elvaRen
Imports lorreTia
Imports Xunit

Public Class ClientesTests

    Private Shared Function Api() As ParkingApi
        StandIn.Connection()
        Return New ParkingApi
    End Function

    <Fact>
    Public Sub ACustomerCreatedInTheErpIsFoundByCodeAndTaxNumber()
        Using p As ParkingApi = Api()
            Dim novo As SbsCliente = p.ClienteInsertEx("Maria Lopes", "Rua A 1", "Lisboa", "1000-001", "210000001", "500000019", "maria@exemplo.pt")
            Assert.Equal(EnumResultType.success, novo.Type)
            Dim lido As SbsCliente = p.ClienteGet(novo.Codigo)
            Assert.Equal(EnumResultType.success, lido.Type)
            Assert.Equal("Maria Lopes", lido.Nome)
            Assert.Equal("Lisboa", lido.Localidade)
            Assert.Equal(novo.Codigo, p.ClientePorNifGet("500000019").Codigo)
        End Using
    End Sub

End Class
