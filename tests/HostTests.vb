Imports System.ServiceModel
Imports elvaRen
Imports lorreTia
Imports Xunit

Public Class HostTests

    <Fact>
    Public Sub TheHostServesParkingApiOverHttp()
        StandIn.Sql("INSERT INTO EXPEDIR (CODIGO, DESCR) VALUES (@p0, @p1)", "HOST1", "Transportadora")
        Dim modos As List(Of SbsModosExpedicao) = Nothing
        ' Mono's ServiceHost.Open leaves a completed TransactionScope on its thread, which would
        ' fail the next SqlClient call there, so the host and its client get a thread of their own.
        Dim run As New Threading.Thread(
            Sub()
                Dim host As ServiceHost = Program.OpenHost()
                Try
                    Dim factory As New ChannelFactory(Of IParkingApi)(New BasicHttpBinding, host.Description.Endpoints(0).Address)
                    modos = factory.CreateChannel().ModosExpedicaoGet()
                    factory.Close()
                Finally
                    host.Close()
                End Try
            End Sub)
        run.Start()
        run.Join()
        Assert.Contains(modos, Function(m) m.Codigo = "HOST1" AndAlso m.Descricao = "Transportadora")
    End Sub

End Class
