Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.Common6

Public Class SetupWizardTests

    ''' <summary>
    ''' The setup wizard's SQL server test (Test button, LocalDB check, server list refinement): a
    ''' server on 127.0.0.1 with nothing listening fails the test and is dropped from the list.
    ''' </summary>
    <Fact>
    Public Sub SqlServerThatDoesNotAnswerFailsItsTestAndIsDropped()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim server = $"127.0.0.1,{CType(probe.LocalEndpoint, IPEndPoint).Port}"
        probe.Stop()

        Dim settings As New SqlConnectionSettings With {.ServerNameInstance = server}
        Assert.False(settings.TestServerConnection(2, True))
        Assert.Empty(SqlConnectionSettings.RefineServerInstancesWithTest({server}, 2))
    End Sub
End Class
