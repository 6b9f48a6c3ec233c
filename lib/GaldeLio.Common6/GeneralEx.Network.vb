Imports System.Net
Imports System.Net.NetworkInformation

Namespace GaldeLio.Common6
    Partial Public Module GeneralEx
        ''' <summary>
        ''' Whether the address (a host name or IP address, with no port) is this computer: localhost, a
        ''' loopback address, the machine's name, or an address of one of its network interfaces.
        ''' </summary>
        Public Function IsLocalIpAddress(address As String) As Boolean
            If String.IsNullOrWhiteSpace(address) Then Return False
            address = address.Trim()
            If address.Equals("localhost", StringComparison.OrdinalIgnoreCase) OrElse address.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then Return True
            Dim parsed As IPAddress = Nothing
            If Not IPAddress.TryParse(address, parsed) Then Return False
            If IPAddress.IsLoopback(parsed) Then Return True
            Return NetworkInterface.GetAllNetworkInterfaces().
                SelectMany(Function(n) n.GetIPProperties().UnicastAddresses).
                Any(Function(u) u.Address.Equals(parsed))
        End Function

        ''' <summary>The running program's version, as its title bar and licence data show it (e.g. "6.1.2").</summary>
        Public Function GetApplicationVersionString() As String
            Return GetApplicationInformationalVersion(True)
        End Function
    End Module
End Namespace
