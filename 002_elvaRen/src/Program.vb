Imports System.ServiceModel

''' <summary>
''' The start: hosts ParkingApi as App.config declares it and runs until the process is stopped.
''' </summary>
Public Module Program

    Public Function OpenHost() As ServiceHost
        Dim host As New ServiceHost(GetType(ParkingApi))
        host.Open()
        Return host
    End Function

    Sub Main()
        Dim host As ServiceHost = OpenHost()
        For Each ep In host.Description.Endpoints
            Console.WriteLine("ParkingApi a escutar em " & ep.Address.Uri.ToString)
        Next
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
