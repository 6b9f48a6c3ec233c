' Runs the main window's shutdown sequence and two Database menu commands. On Closing, a chain of
' guards can cancel the close: a required login, auto-scheduling that is still busy, running
' tasks, a confirmation prompt, then warnings about playing media and open recorders. Only when
' every guard passes does it set ExitInProgress and log out. Closed then tears down the tile views
' and shuts the application down. The settings command reloads or closes stations after the dialog
' is accepted, and the split-groups command reuses an open editor window or creates one.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports GongSolutions.Wpf.DragDrop
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.ReadWriteOrder6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.UI.Converter
Imports GaldeLio.Common6.UI.Dialog
Imports GaldeLio.Common6.UI.Navigation
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Billings
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI.Splits
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayout6.AutomationConversion
Imports GaldeLio.MyriadPlayout6.Dialogs
Imports GaldeLio.MyriadPlayout6.Layouts.Tiles
Imports GaldeLio.MyriadPlayout6.My
Imports GaldeLio.MyriadPlayout6.Publishing
Imports GaldeLio.MyriadPlayout6.Reporting
Imports GaldeLio.MyriadPlayout6.Tiles
Imports GaldeLio.MyriadPlayout6.Types
Imports GaldeLio.MyriadPlayout6.ViewModels
Imports GaldeLio.MyriadPlayout6.Views
Imports GaldeLio.MyriadPlayout6.Views.SideView
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Qae
Imports GaldeLio.MyriadPlayoutCore6.Trigger
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.RibbonView
Imports CompletionGroup = GaldeLio.Common6.ReadWriteOrder6.CompletionGroup
Imports MediaDeviceState = GaldeLio.MyriadMediaEngineCore6.MediaDeviceBase.MediaDeviceState
Imports MediaPlayerState = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState
Imports MediaPlayerStatus = GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.StatusEnum
Imports SavedVCU = GaldeLio.MyriadPlayoutCore6.Schedule.SavedVCU
Imports ScheduleItem = GaldeLio.MyriadPlayoutCore6.Schedule.ScheduleItem
Imports TiledViewItemState = Telerik.Windows.Controls.TiledView.TiledViewItemState
Imports TrimTimeParts = GaldeLio.MyriadPlayoutCore6.ListItemTime.TrimTimeParts
Imports Window = System.Windows.Window
Imports GaldeLio.MyriadPlayout6.Licensing

Partial Friend Class MainWindow
    Inherits Window
    Implements IDropTarget

#Region "Properties"

#End Region

#Region "Methods"

#End Region

#Region "Event handlers"

    ''' <summary>
    ''' Each cancellation happens before the first Await. Because this is an Async Sub, the event
    ''' returns to WPF at that Await, and a later e.Cancel would have no effect. Once ExitInProgress
    ''' is set, any further Closing passes straight through.
    ''' </summary>
    Friend Async Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing

        ' This is the last line of defence which tries to prevent instant window closure without allowing the option to cancel.

        If My.Application.ExitInProgress Then Return

        ' Collate some data on the close attempt.
        Dim metricDetails As New Dictionary(Of String, String)
        ' Metrics are collected as the checks run and are sent with either the cancelled or the
        ' completed close event.
        Dim metricValues As New Dictionary(Of String, Double)

        ' The login rule is checked only against the first active station. It blocks only when no
        ' user is logged in, that station has a Qae, the directory setting is on, and its Qae is
        ' running.
        If _CurrentUser Is Nothing AndAlso
        ActiveStations.FirstOrDefault()?.ActiveStationInfo?.Qae IsNot Nothing AndAlso My.Application.PlayoutSettings.Directory.OnlyLoggedInUsersCanQuit AndAlso DirectCast(ActiveStations.First().ActiveStationInfo.Qae, QaeBase).QaeState.IsRunning Then
            TopMostMessageBox.Show(PlayoutStringResources.LoginBeforeQuitErrorText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            e.Cancel = True
            Return
        End If

        ' The first station whose auto-schedule status is not Idle shows one warning and cancels
        ' the close. The remaining stations are not checked.
        If ActiveStations.Count > 0 Then
            For Each station In ActiveStations
                If station.ActiveStationInfo.AutoScheduleStatus <> ActiveStationInfo.AutoScheduleStatusEnum.Idle Then
                    TopMostMessageBox.Show(PlayoutStringResources.WaitUntilScheduleFinishedWarningText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    e.Cancel = True
                    Return
                End If
            Next
        End If

        ' Make sure that no running tasks (live updates, loading Playlists etc.) are aborted by closing the window.
        If ActiveTasks.CurrentActions.Any Then
            ' This guard runs before the confirmation prompt, so the user is never asked to
            ' confirm while work is still pending.
            TopMostMessageBox.Show(PlayoutStringResources.WaitForTaskCompletionWarningText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            e.Cancel = True
            Return
        End If

        ' If there are no tasks currently running then prompt the user for permission to close the application.

        If TopMostMessageBox.Show(PlayoutStringResources.AreYouSureClosePlayoutPromptText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
            ' At this point both metric dictionaries are still empty, because the media checks
            ' come later.
            WindowWatcher?.TrackEvent("windowClosingCancelled", metricDetails, metricValues)
            e.Cancel = True
            Return
        End If

        ' If there are any running items, or active recordings then prompt the user that the media is still playing.
        If My.Application.MediaEngine IsNot Nothing Then
            Dim mePlayouts = My.Application.MediaEngine
            ' The running count is the total number of players minus the count returned by
            ' GetAvailablePlayerCount. For example, with 4 players and 3 returned, 1 is treated as
            ' running and the warning is shown.
            Dim runningPlayerCount = mePlayouts.MediaPlayers.NumberPlayers - mePlayouts.MediaPlayers.GetAvailablePlayerCount(MediaPlayerState.StatusEnum.Playing)
            metricValues.Add("runningMediaItemsCount", runningPlayerCount)
            If runningPlayerCount > 0 Then
                metricDetails.Add("warningReasonPlaying", "atLeastOneRunningItem")
                If TopMostMessageBox.Show(PlayoutStringResources.ItemPlayingCloseWarningPromptText, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                    WindowWatcher?.TrackEvent("windowClosingCancelled", metricDetails, metricValues)
                    e.Cancel = True
                    Return
                End If
            End If

            ' Any recorder whose status is not Closed counts as active. The list is materialised
            ' once, so the count, the metric and the loop all use the same snapshot.
            Dim recorderList = mePlayouts.MediaRecorders.Devices.Where(Function(r) r.Value.GetStatus() <> MediaDeviceState.StatusEnum.Closed).ToList()
            Dim recordersWithEvents As Integer = recorderList.Count
            metricValues.Add("recordingMediaItemsCount", recorderList.Count)
            If recordersWithEvents > 0 Then
                metricDetails.Add("warningReasonRecording", "atLeastOneRecordingItem")
                If TopMostMessageBox.Show(PlayoutStringResources.ItemRecordingCloseWarningPromptText, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                    WindowWatcher?.TrackEvent("windowClosingCancelled", metricDetails, metricValues)
                    e.Cancel = True
                    Return
                End If

                ' Stop any running recording.
                For Each rk In recorderList
                    ' Only audio recorders are paused and then saved or abandoned. Other recorder
                    ' types in the list are left as they are.
                    If TypeOf (rk.Value) Is MediaRecorderAudio Then
                        Dim recorder = CType(rk.Value, MediaRecorderAudio)
                        ' A recorder that is running is paused first, so recording stops while the
                        ' user decides whether to keep it.
                        If recorder.Status = MediaRecorderAudio.RecorderStateEnum.Running Then
                            recorder.PauseRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                        End If

                        ' The prompt shows the recorded length in minutes and seconds and defaults
                        ' to Yes. Answering No abandons the recording, and any other answer saves
                        ' it.
                        If TopMostMessageBox.Show(String.Format(PlayoutStringResources.SaveNewRecordingValuePromptText, TrimmedTime(recorder.RecordedTimeActual, TrimTimeParts.LMinsSecs)), GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.No Then
                            recorder.AbandonRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                        Else
                            recorder.CloseAndSaveRecording(MediaRecorderAudio.RecorderEventArgs.ActionSourceEnum.User)
                        End If
                    End If
                Next
            End If
        End If

        ' The flag is set before awaiting logout, so a Closing event raised during or after logout
        ' returns immediately at the top guard instead of prompting again.
        My.Application.ExitInProgress = True

        Await My.Application.LogoutAsync(Application.LogoutReasonEnum.Shutdown, False)
        WindowWatcher?.TrackEvent("windowClosing", metricDetails, metricValues)

    End Sub


    ''' <summary>
    ''' The order matters: tiles are torn down first, then the application's own shutdown is
    ''' awaited, and only then is the WPF application stopped.
    ''' </summary>
    Private Async Sub Me_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        ' Flush each of the tile views - need to do this async and not on dispose of the item due to OLE rendering.

        If LayoutManager.ActiveLayout?.AllTiles IsNot Nothing Then _
        LayoutManager.ActiveLayout.AllTiles().ToList().ForEach(Sub(v) If v.View IsNot Nothing Then My.Application.TeardownViewTile(v.View))
        ' The WPF Shutdown call runs only after this completes, so the application's own cleanup
        ' is not cut short.
        Await My.Application.ShutdownApplicationAsync()
        System.Windows.Application.Current.Shutdown()
    End Sub

    ''' <summary>
    ''' Database | Database settings... : Displays the database settings form so that the user can change each of the database user-definable settings.
    ''' </summary>
    Private Async Sub DatabaseSettingsMenu_Click(sender As Object, e As RoutedEventArgs) Handles DatabaseSettingsMenu.Click

        ' Make a copy of the EnablePerStationAttributes since we need to track if the radio station splits/categories has been switched on or off.

        With My.Application.MyriadDatabase
            ' This value is captured before the dialog so that a change to per-station attributes
            ' can be detected afterwards.
            Dim beStationSplitsEnabled As Boolean = .DatabaseSettings.Media.EnablePerStationAttributes

            ' The last argument enables split editing only when the licence allows at least one
            ' split. Stations are reloaded only when the dialog returns True.
            If Await DbCoreUIShared.DisplayDatabaseSettingsAsync(My.Application.MyriadDatabase,
                                                My.Application.DirectoryDatabase,
                                                My.Application.CurrentUser, False, My.Application.AllowedFeatures.MaximumNumberSplits > 0) Then

                ' Compare the changed/unchanged status of the user-definable database settings.
                If beStationSplitsEnabled <> .DatabaseSettings.Media.EnablePerStationAttributes Then
                    ' This only tells the user that a restart is needed. No restart is performed
                    ' here.
                    MessageBox.Show(DatabaseResources.ChangeToCategorisationRestartPlayoutText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End If

                ' The loop runs over a copy, so closing a station cannot disturb the enumeration
                ' of ActiveStations.
                For Each station In ActiveStations.ToList()
                    ' A station that no longer exists in the database is closed with the
                    ' StationNotFound reason. Every other station has its settings reloaded.
                    If My.Application.MyriadDatabase.GetStationInfo(station.ActiveStationInfo.StationInfo.StationId) Is Nothing Then
                        Await My.Application.CloseStationAsync(station.ActiveStationInfo, Application.CloseStationReasonEnum.StationNotFound, False)
                        Continue For
                    End If
                    Await LoadStationSettingsAsync(station)
                Next
                ' Settings may change what commands are allowed, so command enablement is
                ' re-evaluated after all stations are processed.
                RaiseAllDelegateCommandCanExecutes(Me)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Only one split-groups editor is kept open. If one already exists, it is brought forward
    ''' instead of a second one being created.
    ''' </summary>
    Private Async Sub SplitGroupsMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SplitGroupsMenu.Click
        ' This MUST be called from a menu attached to ANOTHER window who is NOT the database window.

        If Application.Current.Windows.Cast(Of Object).Where(Function(w) TypeOf w Is GaldeLio.MyriadDatabaseCore6.UI.Splits.EditSplitGroupsWindow).Select(Function(w) DirectCast(w, GaldeLio.MyriadDatabaseCore6.UI.Splits.EditSplitGroupsWindow)).FirstOrDefault IsNot Nothing Then
            ' Errors from focusing or activating the existing window are ignored, so the click
            ' never fails. Each of the two calls repeats the same window lookup.
            Try
                Application.Current.Windows.Cast(Of Object).Where(Function(w) TypeOf w Is GaldeLio.MyriadDatabaseCore6.UI.Splits.EditSplitGroupsWindow).Select(Function(w) DirectCast(w, GaldeLio.MyriadDatabaseCore6.UI.Splits.EditSplitGroupsWindow)).FirstOrDefault.Focus()
                Application.Current.Windows.Cast(Of Object).Where(Function(w) TypeOf w Is GaldeLio.MyriadDatabaseCore6.UI.Splits.EditSplitGroupsWindow).Select(Function(w) DirectCast(w, GaldeLio.MyriadDatabaseCore6.UI.Splits.EditSplitGroupsWindow)).FirstOrDefault.Activate()
            Catch ex As Exception

            End Try
        Else
            ' The wait cursor covers loading the details. Show does not block, so the cursor is
            ' restored as soon as the window appears.
            Using New WaitCursor
                ' Making this window the owner keeps the editor above it.
                Dim editSplitGroupDialog = New EditSplitGroupsWindow(MyriadDatabase) With {.Owner = Me}
                Await editSplitGroupDialog.LoadDetailsAsync()
                editSplitGroupDialog.Show()
            End Using
        End If

    End Sub

#End Region

End Class
