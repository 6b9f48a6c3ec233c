Imports System.Windows

Namespace GaldeLio.Common6
    ''' <summary>
    ''' Lets a program's HTTP listener through Windows: the URL reservation for every user and the
    ''' firewall's inbound rule, both set with netsh (which asks for elevation).
    ''' </summary>
    Public NotInheritable Class Firewall
        Private Sub New()
        End Sub

        ''' <summary>Asks the user whether to let the address through; True to go ahead.</summary>
        Public Shared Function PromptForFirewallFix(address As String, groupName As String) As Boolean
            Return MessageBox.Show($"Windows is not letting this program listen on {address}.{Environment.NewLine}Reserve the address for {groupName} and open the firewall for it now?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
        End Function

        ''' <summary>Reserves the address for everyone and opens the firewall for the ports.</summary>
        Public Shared Function SetupFirewallOptions(address As String, ports As List(Of Integer), silentMode As Boolean) As Boolean
            Dim commands As New List(Of String) From {$"http add urlacl url={address} user=""{GetEveryoneSecurityGroupName()}"""}
            For Each port In ports
                commands.Add($"advfirewall firewall add rule name=""{GetApplicationTitle()} {port}"" dir=in action=allow protocol=TCP localport={port}")
            Next
            Try
                For Each arguments In commands
                    Using netsh = Process.Start(New ProcessStartInfo("netsh", arguments) With {.Verb = "runas", .UseShellExecute = True, .WindowStyle = ProcessWindowStyle.Hidden})
                        netsh.WaitForExit()
                        If netsh.ExitCode <> 0 Then Return False
                    End Using
                Next
                Return True
            Catch ex As Exception
                ReportError("Setting up the firewall", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>Shows which program holds the port's URL reservations (netsh http show urlacl).</summary>
        Public Shared Sub DisplayHttpServiceInformation(port As Integer)
            Try
                Using netsh = Process.Start(New ProcessStartInfo("netsh", "http show urlacl") With {.UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True})
                    Dim lines = netsh.StandardOutput.ReadToEnd.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Contains($":{port}/"))
                    MessageBox.Show(If(lines.Any, String.Join(Environment.NewLine, lines), $"Port {port} has no URL reservation."), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
                End Using
            Catch ex As Exception
                ReportError("Reading the HTTP service information", ex, False)
            End Try
        End Sub
    End Class
End Namespace
