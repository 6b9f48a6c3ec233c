' Starts the playout application and shuts it down again. StartApplicationAsync starts the engine
' first and stops at any non-success exit code. After that it copies report templates, loads
' key-panel and MIDI support, and then builds, initialises and connects the configured mixer.
' ShutdownApplicationAsync undoes this in reverse order: devices first, then the engine, then a
' log flush. The _IsShutdown flag is shared by both shutdown paths, so the Exit handler does
' nothing more if an explicit shutdown already ran.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.My.Resources
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.ComponentModel
Imports GaldeLio.Common6.UI.My.Resources
Imports GaldeLio.Common6.UI.Telerik
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.Licensing6.My.Resources
Imports GaldeLio.MyriadCore6.Host
Imports GaldeLio.MyriadCoreGrpc6.Hub
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Host
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Services
Imports GaldeLio.MyriadMediaEngineCore6.Utilities
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Library
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Microsoft.AspNet.SignalR.Client
Imports Newtonsoft.Json
Imports Swashbuckle.Application
Imports Telerik.Windows.Controls

''' <summary>
''' Interaction logic for Application.xaml
''' </summary>
Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback, INotifyPropertyChanged

#Region "Start & Shutdown"

    ''' <summary>
    ''' The engine's exit code is passed back unchanged only when it is not Success. After the
    ''' engine starts, this returns Success even if mixer setup fails, because mixer problems are
    ''' reported or shown to the user rather than returned.
    ''' </summary>
    Private Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)
        ' Uses the computer name as the metrics user id.
        Metrics.SetRaygunUserId(My.Computer.Name)

        ' Start Engine
        Dim result As ExitCodesEnum = Await StartEngineAsync(LocationInfo.SoftwareTypeEnum.MyriadPlayout)
        ' A failed engine start ends startup here, so templates, key panels, MIDI and the mixer
        ' are never set up.
        If result <> ExitCodesEnum.Success Then
            Return result
        End If

        ' Copy SSRS Report templates if not already created
        DbCoreShared.CopyReportTemplates(My.Application.Info, SharedSettings.FileLocations, False, CmdLineSilent)

        ' Load xkeys (non blocking, but might have an exception if drivers not installed)
        Await LoadXKeysHandlerAsync()

        ' Load midi
        Await LoadMidiSupportAsync()

        ' Mixer setup runs only when a type other than None is configured. Each case builds its
        ' mixer with the shared connection and behaviour settings, calls Initialise, and only then
        ' assigns MixerInterface.
        With PlayoutSettings.Mixer
            If .MixerType <> PlayoutSettings.MixerTypeEnum.None Then
                Try
                    ___BRDebug.Append("Creating mixer interface")
                    MainSplash.SetCurrentAction(PlayoutStringResources.CreatingMixerInterfaceEllipsisText)
                    ' If the configured type matches no case, MixerInterface keeps its previous
                    ' value.
                    Select Case .MixerType
                        Case PlayoutSettings.MixerTypeEnum.SRM
                            Dim srmMixer = New SRMMixer(MediaEngine, HardwareManager) With {.ConnectionSettings = PlayoutSettings.Mixer.Connection, .Behaviour = PlayoutSettings.Mixer.Behaviour}
                            srmMixer.Initialise()
                            MixerInterface = srmMixer
                        Case PlayoutSettings.MixerTypeEnum.AEQ
                            ' This mixer, and two of the others below, also take Favourites in
                            ' their constructor.
                            Dim aeqMixer = New AEQMixer(MediaEngine, HardwareManager, Favourites) With {.ConnectionSettings = PlayoutSettings.Mixer.Connection, .Behaviour = PlayoutSettings.Mixer.Behaviour}
                            Try
                                ' Mixer-specific settings are read from a JSON string in the
                                ' settings. If parsing fails, the exception is swallowed, Settings
                                ' keeps whatever value it had, and Initialise still runs.
                                aeqMixer.Settings = JsonConvert.DeserializeObject(Of AEQMixer.AeqConnectionSettings)(_PlayoutSettings.Mixer.Settings)
                            Catch ex As Exception
                            End Try
                            aeqMixer.Initialise()
                            MixerInterface = aeqMixer
                        Case PlayoutSettings.MixerTypeEnum.DHD
                            Dim dhdMixer As New Mixers.DHD.DHDMixer(MediaEngine, HardwareManager) With {.ConnectionSettings = PlayoutSettings.Mixer.Connection, .Behaviour = PlayoutSettings.Mixer.Behaviour}
                            dhdMixer.Initialise()
                            MixerInterface = dhdMixer
                        Case PlayoutSettings.MixerTypeEnum.Wheatstone
                            Dim wheatstoneMixer As New Mixers.Wheatstone.WheatstoneMixer(MediaEngine, HardwareManager) With {.ConnectionSettings = PlayoutSettings.Mixer.Connection, .Behaviour = PlayoutSettings.Mixer.Behaviour}
                            wheatstoneMixer.Initialise()
                            MixerInterface = wheatstoneMixer
                            ' Besides becoming the mixer interface, this mixer is also registered
                            ' with HardwareManager as another device.
                            HardwareManager.AddOtherDevice(wheatstoneMixer)
                        Case PlayoutSettings.MixerTypeEnum.DR
                            Dim drAirLiteMixer As New DRAirLite.DRAirLiteMixer(MediaEngine, HardwareManager, Favourites) With {.ConnectionSettings = PlayoutSettings.Mixer.Connection, .Behaviour = PlayoutSettings.Mixer.Behaviour}
                            drAirLiteMixer.Initialise()
                            MixerInterface = drAirLiteMixer
                        Case PlayoutSettings.MixerTypeEnum.DRAirence
                            Dim drAirence As New DRAirence.DRAirenceMixer(MediaEngine, HardwareManager) With {.ConnectionSettings = PlayoutSettings.Mixer.Connection, .Behaviour = PlayoutSettings.Mixer.Behaviour}
                            drAirence.Initialise()
                            MixerInterface = drAirence
                            'Give AudioServerAPI access
                            HardwareManager.AddOtherDevice(drAirence)
                        Case PlayoutSettings.MixerTypeEnum.DRAuron
                            Dim drAuron As New Mixers.DRAuron.DRAuronMixer(MediaEngine, HardwareManager, Favourites) With {.ConnectionSettings = PlayoutSettings.Mixer.Connection, .Behaviour = PlayoutSettings.Mixer.Behaviour}
                            drAuron.Initialise()
                            MixerInterface = drAuron
                        Case PlayoutSettings.MixerTypeEnum.Axia
                            Dim oMixer = New AxiaMixer(MediaEngine, HardwareManager) With {.ConnectionSettings = PlayoutSettings.Mixer.Connection, .Behaviour = PlayoutSettings.Mixer.Behaviour}
                            oMixer.Initialise()
                            MixerInterface = oMixer
                        Case PlayoutSettings.MixerTypeEnum.Calrec
                            Dim calrecMixer = New Mixers.Calrec.CalrecMixer(MediaEngine, HardwareManager) With {.ConnectionSettings = PlayoutSettings.Mixer.Connection, .Behaviour = PlayoutSettings.Mixer.Behaviour}
                            calrecMixer.Initialise()
                            MixerInterface = calrecMixer
                    End Select
                    ' Stays Nothing when the type matched no case and nothing was set earlier, in
                    ' which case no connection is attempted.
                    If MixerInterface IsNot Nothing Then
                        Dim mixerStartResult = Await MixerInterface.StartConnectionAsync(False)
                        ' The null-conditional skips a Nothing result. The string comparison
                        ' against "" is true only for a non-empty message. So a failure shows a
                        ' warning box, but startup still goes on.
                        If mixerStartResult?.FailOrExceptionMessage > "" Then MessageBox.Show(String.Format(PlayoutStringResources.FailedToStartMixerConnectionColonText, mixerStartResult.FailOrExceptionMessage), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If
                Catch ex As Exception
                    ' Any exception from construction, Initialise or StartConnectionAsync ends up
                    ' here. It is reported with the mixer type's description, and startup
                    ' continues to return Success.
                    ReportError(String.Format(PlayoutStringResources.OpeningConnectionToConfigured0MixerDeviceText, .MixerType.EnumDescription), ex, False)
                End Try
            End If
        End With

        Return ExitCodesEnum.Success
    End Function

    ''' <summary>
    ''' Handles the WPF Exit event. It logs the exit code and runs shutdown only if
    ''' ShutdownApplicationAsync has not already finished or started.
    ''' </summary>
    Private Async Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        Const Context = "Application_Exit"
        ___BRDebug.EnterMethod2(DebugMode.Verbose, $"Exit Code: {e.ApplicationExitCode}", Context)
        If Not _IsShutdown Then
            Await ShutdownApplicationAsync()
        End If
        ___BRDebug.ExitMethod2(DebugMode.Verbose, "", Context)
    End Sub

    Friend Async Function ShutdownApplicationAsync() As Task
        Const Context = "ShutdownApplicationAsync"
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", Context)
        ' A second call returns at once. That call may come from Application_Exit or from another
        ' caller.
        If _IsShutdown Then
            ___BRDebug.ExitMethod2(DebugMode.Verbose, "Already shutdown", Context)
            Exit Function
        End If
        ' The flag is set before the first Await. This way, a call that arrives while the awaits
        ' below are pending sees it and exits, instead of stopping the same devices twice.
        _IsShutdown = True

        ' The key-panel manager is shut down only when it is running. Either way, a running
        ' instance's reference is cleared.
        If _XKeysManager IsNot Nothing AndAlso _XKeysManager.IsRunning Then
            _XKeysManager.Shutdown(HardwareManager)
            _XKeysManager = Nothing
        End If
        ' The MIDI manager is awaited until it has shut down, then released.
        If _MidiManager IsNot Nothing Then
            Await _MidiManager.ShutDownAsync()
            _MidiManager = Nothing
        End If

        DesktopAppShared.TerminateSmoothEditors()

        ' The mixer connection is stopped before the engine. The mixer was built with MediaEngine,
        ' and this mirrors the startup order in reverse.
        If MixerInterface IsNot Nothing Then
            Await MixerInterface.StopConnectionAsync()
            MixerInterface = Nothing
        End If

        ' Stop engine
        Await ShutdownEngineAsync()
        ' The exit entry is written before the flush, so it is included in the flushed
        ' asynchronous log.
        ___BRDebug.ExitMethod2(DebugMode.Verbose, "", Context)

        'flush async log write
        ___BRDebug.FlushAsyncLogs()
    End Function

#End Region

End Class
