Imports GaldeLio.MyriadMediaEngineHost6.Connections

''' <summary>
''' The host's start: the profile (/Profile=Name, else Profile1) gives the settings and the
''' engine, whose players are then served over SignalR and gRPC, and the host's log items go to
''' the engine's log; at exit the listeners close and the engine ends.
''' </summary>
Class Application
    Public ReadOnly Property EngineHostSettings As New EngineHostSettings
    Public ReadOnly Property MediaEngineServer As New MediaEngineServerHost
    Public ReadOnly Property Info As New ApplicationServices.AssemblyInfo(GetType(Application).Assembly)

    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim profileName As String = GetStringSection2(Environment.CommandLine, "/Profile", "=", False, " ", True)
        If profileName = "" Then profileName = "Profile1"
        AddHandler MediaEngineServer.LogHistoryItemEvent, AddressOf MyriadMediaEngineCore6.MediaEngCoreShared.AppLog.Add

        If Not EngineHostSettings.LoadProfile(profileName, False) OrElse Not MediaEngineServer.LoadProfile(profileName, False) Then
            Shutdown(-1)
            Return
        End If
        Dim created = Await MediaEngineServer.CreateMediaPlayersAsync(False)
        If Not created.Result Then
            Shutdown(-1)
            Return
        End If

        WebServiceHost.Initialize(EngineHostSettings, MediaEngineServer.MediaEngine)
        WebServiceHost.StartupListener(False)
        EngineHostStatusWindow.DisplayCommand.Execute(Nothing)
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        Task.Run(Async Function()
                     Await WebServiceHost.ShutdownListenersAsync()
                     Await MediaEngineServer.TerminateMediaEngineAsync()
                 End Function).Wait()
    End Sub
End Class
