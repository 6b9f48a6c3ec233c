' Registers remote media engines with the database when their configuration changes, and reopens
' and auto-starts stations at startup. A configuration-change event is passed to a routine that
' turns the engine type into a software type and registers the remote machine's name and version.
' At startup, stations are opened from the saved running state, or by prompting. Stations that
' qualify for automatic log playback are then collected. After an optional countdown window, all
' of them are started in parallel, or the cancellation is logged and the saved running and on-air
' flags are cleared.
Imports GaldeLio.Common6.StringFunctions
Imports GaldeLio.Common6.My.Resources
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Constants
Imports GaldeLio.Common6.CoreEnums
Imports GaldeLio.Common6.FilePathFunctions
Imports GaldeLio.Common6.LogFunctions
Imports GaldeLio.Common6.ExceptionFunctions
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.UICommands
Imports GaldeLio.Common6.UI.WPFFunctions
Imports GaldeLio.Common6.UI.WPFControls
Imports GaldeLio.Common6.MyriadCoreCommon
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.CoreEnums
Imports GaldeLio.Directory6.ModDirectory
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Licensing6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ModMyriadDatabase
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.SmoothStream6
Imports GaldeLio.Publishing6
Imports GaldeLio.Publishing6.CoreEnums
Imports GaldeLio.Publishing6.PublisherFunctions
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Constants
Imports GaldeLio.MyriadMediaEngineCore6.UI.UICommands
Imports GaldeLio.MyriadMediaEngineCore6.UI.WPFConversion
Imports GaldeLio.MyriadPlayoutCore6.UI.SettingsPages
Imports Grpc.Core
Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports System.Web.Http
Imports System.Windows
Imports System.Windows.Threading
Imports IctPlayoutEventLogControl


Partial Public Class Application
    Inherits System.Windows.Application
    Implements GaldeLio.MyriadDatabaseCore6.IAppCallback
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Event handlers"

    ''' <summary>
    ''' Async Sub matches the event delegate, so an exception from the awaited routine surfaces on
    ''' the synchronization context rather than reaching the event raiser.
    ''' </summary>
    Private Async Sub HandleMediaConfigurationChangedEventAsync(sender As MyriadMediaEngineCore6.MediaEngineRemote, e As EventArgs)

        Await ProcessMediaConfigurationChangedAsync(sender, e)

    End Sub

#End Region

    ''' <summary>
    ''' Does nothing unless the sender exists and reports an instance version; the null-conditional
    ''' check covers a missing sender as well.
    ''' </summary>
    Private Async Function ProcessMediaConfigurationChangedAsync(sender As MyriadMediaEngineCore6.MediaEngineRemote, e As EventArgs) As Task

        'Bug 335: Update the remote log configuration
        If sender?.InstanceVersion IsNot Nothing Then
            ' QAE stays the result when application information is missing or the engine type is
            ' neither Remote nor Server; for example, Server gives QAEServer.
            Dim SoftwareType As LocationInfo.SoftwareTypeEnum = LocationInfo.SoftwareTypeEnum.QAE
            If sender.RemoteApplicationInformation IsNot Nothing Then
                Select Case sender.RemoteApplicationInformation.EngineType
                    Case GetApplicationInformationResult.Types.EngineTypeEnum.Remote
                        SoftwareType = LocationInfo.SoftwareTypeEnum.QAE
                    Case GetApplicationInformationResult.Types.EngineTypeEnum.Server
                        SoftwareType = LocationInfo.SoftwareTypeEnum.QAEServer
                End Select
            End If
            ' The version text takes the form "InformationVersion (AssemblyVersion)", and an empty
            ' override address list is passed.
            Dim Params As New RegisterLocationParams(sender.RemoteMachineName, SoftwareType, $"{sender.InstanceVersion?.InformationVersion} ({sender.InstanceVersion?.AssemblyVersion})", EnumDescription(SoftwareType), Nothing) With {
                                        .OverrideIPAddresses = New List(Of String)}

            Dim RegResult As Common6.IntegerResult = Await _MyriadDatabase.RegisterLocationAsync(Params)
            If RegResult IsNot Nothing AndAlso RegResult.Result Then
            End If

        End If

    End Function

#Region "Startup stations"


    ''' <summary>
    ''' Returns whether startup stations were opened; cancellation is checked only after the
    ''' auto-restart decision has been made.
    ''' </summary>
    Private Async Function OpenStartupStationsAsync(ct As CancellationToken) As Task(Of Boolean)
        DebugMethod()

        Dim OpenStartupStations As Boolean
        Dim WasRunning As Boolean = PlayoutSettingsCore.GetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.Playout)
        Dim WasOnAir As Boolean = PlayoutSettingsCore.GetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.Playout)

        ' The last-used station is reopened directly only if the previous session was running and
        ' multi-station mode is off.
        If WasRunning AndAlso Not DirectCast(PlayoutSettings, PlayoutSettingsCore).MultiStationEnabled Then
            OpenStartupStations = Await PromptOpenStationAsync(LoginReasonEnum.Startup, DirectCast(PlayoutSettings, PlayoutSettingsCore).LastStationId, CmdLineSilent)
        End If

        ' Falls back to the general prompt when the direct reopen was skipped or did not open a
        ' station.
        If Not OpenStartupStations Then
            OpenStartupStations = Await PromptOpenStationAsync(LoginReasonEnum.Startup, CmdLineSilent)
        End If

        'Start any autorestarts
        Dim AutoRestartInfo As New List(Of Tuple(Of ActiveStationInfo, TimeSpan))
        If OpenStartupStations Then
            For Each ActiveStation As ActiveStationInfo In ActiveStations.Values
                If ActiveStation?.MyriadLog IsNot Nothing Then
                    With ActiveStation.MyriadLog.StationSettings.Qae
                        ' Non-short-circuit And/Or evaluate every operand; /LogStart matches
                        ' anywhere in the command line, ignoring case.
                        If (WasRunning And .AutoRestartIsEnabled) Or Environment.CommandLine.IndexOf("/LogStart", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                            Dim Delay As TimeSpan = TimeSpan.Zero
                            ' The configured auto-restart delay takes precedence over any
                            ' command-line value.
                            If (WasRunning And .AutoRestartIsEnabled) Then
                                Delay = .AutoRestartDelayDuration
                            Else
                                ' Reads the text after "/LogStart=" up to the next space, so
                                ' "/LogStart=30" gives 30 seconds, while a missing, non-numeric or
                                ' non-positive value leaves the delay at zero.
                                Dim ParameterValue As String = GetStringSection2(Environment.CommandLine, "/LogStart", "=", False, " ", True)
                                If Not String.IsNullOrEmpty(ParameterValue) Then
                                    If Val(ParameterValue) > 0 Then
                                        Delay = TimeSpan.FromSeconds(Val(ParameterValue))
                                    End If
                                End If
                            End If
                            AutoRestartInfo.Add(New Tuple(Of ActiveStationInfo, TimeSpan)(ActiveStation, Delay))
                        End If
                    End With
                End If
            Next

        End If

        If AutoRestartInfo.Count > 0 Then
            Append("Auto-starting log playback(s)")
            Dim DoOpen As Boolean = False
            ' Only the first entry's delay decides whether the countdown window appears; if the
            ' first is zero and a later one is 20 seconds, all stations still start at once.
            If AutoRestartInfo.First.Item2 = TimeSpan.Zero Then
                DoOpen = True
            Else
                Append("Displaying AutoRestart window")
                Dim AutoRestartNotification As New AutoRestartWindow(AutoRestartInfo.First.Item2) With {.Owner = MainWindow}
                DoOpen = AutoRestartNotification.ShowDialog().Value
                AutoRestartNotification.Close()
            End If

            ' A cancellation here returns False even though stations may already have been opened
            ' above.
            If ct.IsCancellationRequested Then
                ExitMethod("AutoRestart cancelled")
                Return False
            End If

            If DoOpen Then
                Dim OpenStationTasks As New List(Of Task)
                For Each Info As Tuple(Of ActiveStationInfo, TimeSpan) In AutoRestartInfo
                    If Info.Item1 IsNot Nothing Then
                        ' Each log start runs on the thread pool and receives the on-air state
                        ' saved from the previous session.
                        OpenStationTasks.Add(Task.Run(
                                        Function() Info.Item1.LogStartAsync(WasOnAir)))
                    End If

                Next

                ' WhenAll rethrows a failure from any start; it is swallowed so that one failed
                ' station does not abort the method after the others have started.
                Try
                    Await Task.WhenAll(OpenStationTasks)
                Catch exTaskWhenAll As Exception
                    'Don't worry
                End Try

            Else
                Append("Auto-starting log playback cancelled")
                ' Records the user cancellation as a log-playback event, and clearing both flags
                ' stops the next startup from auto-restarting.
                Await DirectoryDatabase.AddEventAsync(New EventItem(2004, 2, My.Resources.GeneralResources.UserCancelledText, DirectoryEventStatusEnum.LogPlayback))
                PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.Playout, False)
                PlayoutSettingsCore.SetLastHadOnAirControl(LocationInfo.SoftwareTypeEnum.Playout, False)
            End If

        End If

        ' Reports whether stations were opened, not whether auto-start ran.
        ExitMethod("Result:" & OpenStartupStations)
        Return OpenStartupStations

    End Function

#End Region


End Class
