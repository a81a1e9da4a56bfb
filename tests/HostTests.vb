Imports System.ServiceModel
Imports elvaRen
Imports lorreTia
Imports Xunit

Public Class HostTests

    ''' <summary>Opens the host as Program does and runs work through a client of it over HTTP.</summary>
    Friend Shared Sub OverHttp(work As Action(Of IParkingApi))
        StandIn.Connection()
        Dim failure As Exception = Nothing
        ' Mono's ServiceHost.Open leaves a completed TransactionScope on its thread, which would
        ' fail the next SqlClient call there, so the host and its client get a thread of their own.
        Dim run As New Threading.Thread(
            Sub()
                Dim host As ServiceHost = Program.OpenHost()
                Try
                    Dim factory As New ChannelFactory(Of IParkingApi)(New BasicHttpBinding, host.Description.Endpoints(0).Address)
                    work(factory.CreateChannel())
                    factory.Close()
                Catch ex As Exception
                    failure = ex
                Finally
                    host.Close()
                End Try
            End Sub)
        run.Start()
        run.Join()
        If failure IsNot Nothing Then Throw failure
    End Sub

    <Fact>
    Public Sub TheHostServesParkingApiOverHttp()
        StandIn.Sql("INSERT INTO EXPEDIR (CODIGO, DESCR) VALUES (@p0, @p1)", "HOST1", "Transportadora")
        Dim modos As List(Of SbsModosExpedicao) = Nothing
        OverHttp(Sub(api) modos = api.ModosExpedicaoGet())
        Assert.Contains(modos, Function(m) m.Codigo = "HOST1" AndAlso m.Descricao = "Transportadora")
    End Sub

End Class
