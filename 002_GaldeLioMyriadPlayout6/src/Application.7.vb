' Part of the Application class covering three jobs: writing the media engine's pending play logs
' to the database, starting MIDI controller support when the settings enable it, and recording
' into the current user's first free personal media id. Before each play log item is written, it
' is given the location, login name, hardware line state, station and on-air flags. Items are
' written one at a time, in list order. A failure on one item is ignored so the rest still get
' written.
Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis
Imports System.Net.Sockets
Imports GaldeLio.Common6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadCore6.Logging
Imports GaldeLio.MyriadCore6.Servers
Imports GaldeLio.MyriadDatabaseCore6.Logging
Imports GaldeLio.MyriadDatabaseCore6.MyriadUser
Imports GaldeLio.MyriadDatabaseCore6.Servers
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports GaldeLio.MyriadPlayout6.Controls
Imports GaldeLio.MyriadPlayout6.Driver
Imports GaldeLio.MyriadPlayout6.Midi
Imports GaldeLio.MyriadPlayoutCore6.Hardware.BoardManagers
Imports GaldeLio.MyriadPlayoutCore6.Localisation
Imports GaldeLio.MyriadPlayoutCore6.Scheduler
Imports GaldeLio.MyriadPlayoutCore6.Updates
Imports GaldeLio.MyriadPlayoutCore6.Web
Imports Telerik.Windows.Controls

Partial Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Writes all the play logs to the the database
    ''' </summary>
    Friend Shared Async Function WritePlayLogsToDatabaseAsync(engine As MediaEngine) As Task
        ' Without both a database and an engine, the method returns before the logs are fetched
        ' from the engine.
        If My.Application?.MyriadDatabase Is Nothing OrElse engine Is Nothing Then Return
        Dim playLogs As List(Of PlayLogItem) = engine.GetPlayLogs(True)
        If playLogs Is Nothing OrElse playLogs.Count = 0 Then
            Return
        End If
        ' Built once and shared by every item: a comma-joined list of "address-state" pairs for
        ' each line that is not free. Any exception leaves it Nothing.
        Dim HardwareState As String = Nothing
        If My.Application?.HardwareManager?.LineAssignments IsNot Nothing Then
            Try
                HardwareState =
                    String.Join(","c, (From l In My.Application.HardwareManager.LineAssignments Where l.State <> LineAssignmentState.Free Select l.Address.ToString & "-" & l.State).ToList)
            Catch ex As Exception

            End Try
        End If
        For Each item In playLogs
            ' Items with zero or negative played duration are skipped and never written.
            If item.PlayedDuration <= TimeSpan.Zero Then
                Continue For
            End If
            If My.Application.SharedSettings IsNot Nothing Then
                item.PlayedLocationId = My.Application.SharedSettings.LocationId
            End If
            item.MyriadLoginName = If(My.Application?.CurrentUser?.LoginName, String.Empty)
            item.HardwareState = HardwareState
            ' Uses the engine's own station id when it is non-negative, otherwise the first active
            ' station's id. If neither is available, the item keeps whatever StationId it already
            ' had.
            If engine.StationId >= 0 Then
                item.StationId = engine.StationId
            ElseIf My.Application?.ActiveStations?.Values?.FirstOrDefault IsNot Nothing Then
                item.StationId = My.Application.ActiveStations.Values.FirstOrDefault.StationInfo.StationId
            End If
            Try
                Dim activeStation As ActiveStationInfo = Nothing
                If My.Application?.ActiveStations.TryGetValue(item.StationId, activeStation) Then
                    ' Flags are ORed onto the existing OnAirMode, so bits that were already set
                    ' are kept.
                    If activeStation?.OnAir?.IsController Then
                        item.OnAirMode = item.OnAirMode Or PlayLogItem.OnAirModeFlags.OnAirMode
                    End If
                    If activeStation?.SplitManager IsNot Nothing Then
                        If activeStation.SplitManager.IsConnected Then
                            ' Only an OnAirMode split connection adds flags, setting three bits at
                            ' once. Other connection types leave OnAirMode unchanged.
                            Select Case activeStation.SplitManager.ConnectionType
                                Case ConnectionTypeEnum.OnAirMode
                                    item.OnAirMode = item.OnAirMode Or PlayLogItem.OnAirModeFlags.OnAirMode Or PlayLogItem.OnAirModeFlags.SplitConnected Or PlayLogItem.OnAirModeFlags.SplitClient
                            End Select
                        End If
                    End If
                Else
                    ' A station id that is not among the active stations is stored as -1.
                    item.StationId = -1
                End If
            Catch ex As Exception

            End Try
            ' Any exception from the database write is swallowed, so the loop moves on to the next
            ' item.
            Try
                If My.Application?.MyriadDatabase?.PlayLog IsNot Nothing Then
                    'we wait to finishso the order of the play log in OnAir is correct.
                    Await My.Application.MyriadDatabase.PlayLog.AddPlayLogAsync(item, My.Application.CmdLineSilent)
                End If
            Catch ex As Exception

            End Try
        Next
    End Function

    Private Async Function LoadMidiSupportAsync() As Task(Of Boolean)
        Dim connectionSettings = PlayoutSettings.Connections
        ' When MIDI support is disabled, no device lookup happens and the function still returns
        ' True.
        If connectionSettings.MidiControllerSupportEnabled Then
            Dim foundDevices As MidiManager.GetDevicesResult = MidiManager.ReadDevices()
            ' Takes the first device whose name or API name the connection settings recognise.
            Dim device = foundDevices.Devices.FirstOrDefault(Function(d) connectionSettings.IsKnownMidiDevice(d.MidiDevice.Name) OrElse connectionSettings.IsKnownMidiDevice(d.MidiDevice.ApiName))
            If device Is Nothing Then
                ' The task is not awaited, so startup carries on while the prompt waits up to
                ' 30000 ms for an answer.
                Task.Run(Sub()
                             'alert settings the getUserConfirmation message is very chewing with notification
                             'but atleast we can shut it up when settings not open
                             Dim settingsDialog As WindowShared.WindowSharedHost = WindowShared.OpenWindow("Playout Settings")
                             ' The user is asked only when the settings window was obtained and is
                             ' not already showing.
                             If settingsDialog IsNot Nothing AndAlso Not settingsDialog.IsVisible Then
                                 Dim userResult = Kernel.Services.GetService(Of IDialogService).GetUserConfirmation($"Could not find a suitable MIDI device, do you wish to change your playout settings.{Environment.NewLine}A restart will be required to enable MIDI{Environment.NewLine}If no response is given this dialog will close in 30 seconds.{Environment.NewLine}It is recommended that you do not close this dialog", "MIDI Not Detected", False, True, 30000, True)
                                 If userResult = UserConfirmationResult.Yes Then
                                     WindowShared.ShowWindow("Playout Settings")
                                 End If
                             End If
                         End Sub)
            Else
                _MidiManager = New MidiManager
                ' The device is registered with the hardware manager only after StartupAsync
                ' reports success.
                If Await _MidiManager.StartupAsync(device, CmdLineSilent) AndAlso device IsNot Nothing Then
                    HardwareManager.AddOtherDevice(device.MidiDevice)
                End If
            End If

        End If
        ' Returns True whether or not a MIDI device was found or started.
        Return True
    End Function

    ''' <summary>
    ''' An Async Sub, so callers cannot await it or observe its exceptions.
    ''' </summary>
    Private Async Sub RecordIntoPersonalRangeAsync()
        If MyriadDatabase Is Nothing Then Return
        Dim lastSelectC As Integer = MyriadDatabase.Media.FindFirstAvailablePersonalMediaId(_CurrentUser, False)
        ' Recording starts only for a positive id. Zero or less means no free personal id was
        ' found.
        If lastSelectC > 0 Then
            Await DesktopAppShared.RecordMediaItemAsync(lastSelectC, New DesktopAppShared.RecordMediaItemParams With {.ActionSource = MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs.ActionSourceEnum.Manual})
        End If
    End Sub

End Class
