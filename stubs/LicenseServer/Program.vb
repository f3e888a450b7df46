' Stand-in for the licence server: hosts ILicenseService over net.tcp, without security, at the
' address given on the command line (a localhost address), and refuses every request with the
' single byte 1.
Imports System.ServiceModel
Imports Licensing

Module Program
    Sub Main(ByVal args As String())
        Dim host As New ServiceHost(GetType(RefusingLicenseService))
        host.AddServiceEndpoint(GetType(ILicenseService), New NetTcpBinding(SecurityMode.None), New Uri(args(0)))
        host.Open()
        Console.WriteLine("Licence server stand-in listening at " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

Friend Class RefusingLicenseService
    Implements ILicenseService

    Public Function ValidateRequest(ByVal request As Byte()) As Byte() Implements ILicenseService.ValidateRequest
        Return New Byte() {1}
    End Function
End Class
