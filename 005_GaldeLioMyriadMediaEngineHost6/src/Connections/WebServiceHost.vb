Imports GaldeLio.Common6
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports GaldeLio.MyriadMediaEngineHost6.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineHost6.Connections.SignalR
Imports GaldeLio.MyriadMediaEngineHost6.Connections.GrpcConnections
Imports Microsoft.Owin.Hosting
Imports Grpc.Core


Namespace Connections
''' <summary>
''' Starts and stops the host's network listeners: an OWIN web app (the SignalR server) on a
''' configurable HTTP port, and a gRPC server on a fixed port. Initialize must run before
''' StartupListener, because StartupListener returns False while no engine settings are stored. On
''' startup, an access failure from the HTTP listener can lead to a prompt asking to run netsh
''' elevated, which adds a URL reservation and a firewall rule, followed by one retry.
''' ShutdownListenersAsync disposes the web app, kills the gRPC server and removes gRPC clients,
''' clearing the shared fields so the listeners can be started again.
''' </summary>
Public Class WebServiceHost
    ''' <summary>
    ''' Passed with the method name to every EnterMethod2 and ExitMethod2 trace call in this class.
    ''' </summary>
    Private Const SourceFilePath As String = "D:\Developer\Repos\MyriadPlayout6\MyriadMediaEngineHost6\Host\WebServiceHost.vb"

    ''' <summary>
    ''' Stays Nothing until Initialize runs, and while Nothing, StartupListener refuses to start and
    ''' WriteToLogHistory logs every level.
    ''' </summary>
    Private Shared _EngineHostSettings As EngineHostSettings
    Private Shared _MediaEngine As MediaEngine

    ''' <summary>
    ''' Created and started by StartupListener, then killed and set back to Nothing by
    ''' ShutdownListenersAsync.
    ''' </summary>
    Private Shared _SharedHostGrpcServer As Server

    ''' <summary>
    ''' Web (SignalR etc.) Server
    ''' </summary>
    Private Shared _WebAppHost As IDisposable
    ''' <summary>
    ''' True only while ShutdownListenersAsync is running, and reset at its end.
    ''' </summary>
    Private Shared _ShutDownInProgress As Boolean

    Friend Shared MediaPlayerHostCache As New Dictionary(Of Integer, MediaPlayerHost(Of EngineHostManager))

    Public Shared Function StartupListener(silentMode As Boolean) As Boolean
        Const MethodName As String = "StartupListener"

        EnterMethod2(DebugMode.Test, "", MethodName, SourceFilePath, 70)

        ' Precondition: Initialize must have been called first.
        If _EngineHostSettings Is Nothing Then
            ExitMethod2(DebugMode.Test, "no engine settings object", MethodName, SourceFilePath, 73)
            Return False
        End If

        ' Val reads only the leading number of the section, so "/EngineListenPort=9200" gives
        ' 9200, while a non-numeric or zero value keeps the default 9180.
        Dim listenPort As Integer = 9180
        If Environment.CommandLine.IndexOf("/EngineListenPort", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Dim stringValue As String = GetStringSection2(Environment.CommandLine, "/EngineListenPort", "=", False, " ", True)
            If stringValue > "" AndAlso Val(stringValue) > 0 Then
                listenPort = CInt(Val(stringValue))
            End If
        End If

        Dim baseAddress As String =
            String.Format("http://+:{0}/", listenPort.ToString)
        Dim modifiedAddress As String = baseAddress +
                                        $"{SharedFn.MediaEngineHostServiceBasePath}" + "/"

        Try
            _WebAppHost = WebApp.Start(Of StartupWebApp)(modifiedAddress)
        Catch ex As Exception When ex?.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is HttpListenerException
            ReportError("starting the WebApp HTTP listener", ex, True, False)
            ' In silent mode, no prompt is shown and startup stops here.
            If silentMode Then
                ExitMethod2(DebugMode.Test, "Failed", MethodName, SourceFilePath, 96)
                Return False
            End If

            'Only YES will explicitly allow the retry trial operation to proceed now
            Dim defaultUser As String = GetEveryoneSecurityGroupName()
            Const crLf As String = vbLf
            Dim httpListenerErrorText_Part1 As String = GeneralResources.ProblemStartingHTTPListenerError1Text
            Dim httpListenerErrorText_Part2 As String = GeneralResources.ProblemStartingHTTPListenerError2Text
            Dim netshConsoleText As String =
                    String.Format("netsh http add urlacl url={0} user=""{1}""", baseAddress, defaultUser)
            Dim httpListenerErrorText_Part4 As String =
                            GeneralResources.ProblemStartingHTTPListenerError4Text
            ' Shows the four resource texts separated by blank lines, with the exact netsh command
            ' in the middle so the user can run it by hand.
            If MessageBox.Show(String.Format("{1}{0}{0}{2}{0}{0}{3}{0}{0}{4}",
                             crLf, httpListenerErrorText_Part1, httpListenerErrorText_Part2,
                             netshConsoleText, httpListenerErrorText_Part4),
                              GetApplicationTitle(),
                               MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then

                Append("User declined to try NETSH running automatically", DebugMode.Test, DebugIndent.None)
                ' Skipping to the label still starts gRPC, so StartupListener can return True with
                ' no web host running.
                GoTo ProblemStartingListener
            End If

            'The following will TRY to automatically open up the necesay http domain access permissions through UAC
            Try
                'This code gives basic security rights to an address the http dispatch can use on the wider Internet
                'NETSH HTTP ADD URLACL url=http://*:9180/MyriadEngineHost/ user="<username>"
                Dim runas As New ProcessStartInfo("netsh.exe",
                                                  String.Format("http add urlacl url={0} user=""{1}""",
                                                                baseAddress, defaultUser))
                ' The "runas" verb asks for UAC elevation, and the loop polls every 100 ms until
                ' netsh exits, without checking its exit code.
                runas.Verb = "runas"
                Using netshProcess As Process = Process.Start(runas)
                    While Not netshProcess.HasExited()
                        Thread.Sleep(100)
                    End While
                End Using

                ' A failure to add the firewall rule is only reported, and the retry still goes
                ' ahead.
                Try
                    'Run netsh to open the port in the Windows Firewall (if not already done)
                    Const firewallCommand As String =
                                  "advfirewall firewall add rule name=""Myriad v5 HTTP Connection"" dir=in action=allow protocol=TCP localport={0}"
                    Dim command As String = String.Format(firewallCommand, listenPort.ToInvariantString)
                    Dim netshInfo As ProcessStartInfo = New ProcessStartInfo("netsh.exe", command)
                    netshInfo.Verb = "runas"
                    Using netsh As Process = Process.Start(netshInfo)
                        While Not netsh.HasExited()
                            Thread.Sleep(100)
                        End While
                    End Using
                Catch ex3 As Exception
                    ReportError(String.Format(InternetResources.OpeningPortErrorText, listenPort), ex3, False)
                End Try

                ' One retry only, because a second failure ends startup with False.
                Try
                    _WebAppHost = WebApp.Start(Of StartupWebApp)(modifiedAddress)
                Catch ex5 As Exception
                    ReportError(GeneralResources.RequestWebListenerForHTTPRequestsErrorText, ex, silentMode)
                    ExitMethod2(DebugMode.Test, "retry Failed", MethodName, SourceFilePath, 146)
                    Return False
                End Try

            Catch ex4 As Exception
                ' Reached when netsh itself cannot be started, for example when the UAC prompt is
                ' refused.
                ReportError(InternetResources.RequestWindowsToAllowHTTPRequestsErrorText, ex, silentMode)
                ExitMethod2(DebugMode.Test, "retry Failed", MethodName, SourceFilePath, 153)
                Return False
            End Try

        Catch ex2 As Exception
            ReportError(GeneralResources.StartingTheHTTPListenerErrorText, ex2, silentMode)
            ExitMethod2(DebugMode.Test, "Failed", MethodName, SourceFilePath, 161)
            Return False
        End Try

' Reached after the web app has started or after the user has declined the netsh prompt.
ProblemStartingListener:

        'Set up the GRPC Server

        Try
            ' The gRPC server listens on all IPv4 interfaces at fixed port 9181 without TLS, and
            ' unlike the HTTP port, this port is not read from the command line.
            Dim options = MediaEngCoreShared.GetGrpcOptions(MediaEngCoreShared.GetGrpcOptionsEnum.Standard)
            _SharedHostGrpcServer = New Server(options)
            _SharedHostGrpcServer.Services.Add(GaldeLio.MyriadCoreGrpc6.MediaEngine.BindService(New EngineHostManagerGrpc(My.Application.MediaEngineServer.MediaEngine)))
            _SharedHostGrpcServer.Ports.Add(New ServerPort("0.0.0.0", 9181, ServerCredentials.Insecure))
            _SharedHostGrpcServer.Start()
        Catch ex6 As Exception
            ReportError(MediaResources.StartingTheGRPCListenerErrorText, ex6, silentMode)
            ExitMethod2(DebugMode.Test, "Failed", MethodName, SourceFilePath, 180)
            Return False
        End Try

        ' Logged only after both listeners have been handled without a failing return.
        WriteToLogHistory(GeneralResources.StartedText, MediaEngCoreShared.LoggingLevelEnum.information)
        ExitMethod2(DebugMode.Test, "", MethodName, SourceFilePath, 195)
        Return True
    End Function

    ''' <summary>
    ''' Always written to the debug trace, but added to AppLog only when the required level is at or
    ''' below the configured LoggingLevel, or when no settings exist yet.
    ''' </summary>
    Public Shared Sub WriteToLogHistory(ByVal details As String, requiredLoggingLevel As MediaEngCoreShared.LoggingLevelEnum)
        Append("WriteToLogHistory : " & details, DebugMode.Test)
        If _EngineHostSettings Is Nothing OrElse requiredLoggingLevel <= _EngineHostSettings.LoggingLevel Then _
            MediaEngCoreShared.AppLog.Add(New AppLogItemStruct(,, details))
    End Sub


    ''' <summary>
    ''' Private, so the class is used only through its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Must run before StartupListener, and the stored settings also control the filtering in
    ''' WriteToLogHistory.
    ''' </summary>
    Public Shared Sub Initialize(engineHostSettings As EngineHostSettings, mediaEngine As MediaEngine)
        _EngineHostSettings = engineHostSettings
        _MediaEngine = mediaEngine
    End Sub

    Public Shared Async Function ShutdownListenersAsync() As Task
        Const MethodName As String = "ShutdownListenersAsync"
        EnterMethod2(DebugMode.Test, "", MethodName, SourceFilePath, 206)

        _ShutDownInProgress = True
        WriteToLogHistory(GeneralResources.ShuttingDownText, MediaEngCoreShared.LoggingLevelEnum.information)

        If _WebAppHost IsNot Nothing Then
            Try
                Append("Shutting down SignalR Server", DebugMode.Test, DebugIndent.None)
                ' A disposal error is ignored, and the Finally block always clears the field so
                ' that later calls skip this step.
                _WebAppHost?.Dispose()
            Catch ex As Exception
                'not critical as we're shutting down anyway
            Finally
                _WebAppHost = Nothing
            End Try
        End If

        If _SharedHostGrpcServer IsNot Nothing Then
            Append("Shutting down GRPC Server", DebugMode.Test, DebugIndent.None)
            ' KillAsync cancels calls still in progress instead of waiting for them to finish, and
            ' clearing the field afterwards allows a later StartupListener to create a new server.
            Await _SharedHostGrpcServer.KillAsync
            _SharedHostGrpcServer = Nothing
        End If

        ' Runs even when no gRPC server was started.
        Await EngineHostManagerGrpc.RemoveClientsAsync()

        WriteToLogHistory(MediaResources.ServiceShutdownText, MediaEngCoreShared.LoggingLevelEnum.information)
        _ShutDownInProgress = False
        ExitMethod2(DebugMode.Test, "", MethodName, SourceFilePath, 246)
    End Function

End Class
End Namespace
