' Handles the automatic-update exit hooks, opens or reuses a station's log window and positions
' it, runs periodic statistics and housekeeping from an application timer, and forwards event
' items to the directory database. The update-close path sets ExitInProgress, switches to standby
' and awaits ShutdownApplicationAsync before shutting down. The timer handler does several
' once-per-interval or once-per-day jobs, then lets every active station run its own periodic
' tick, and restarts the timer at the end. The log-window handler reads LogWindowPreferences for
' placement and fills in a missing station id from the first active station.
Imports System.ComponentModel
Imports System.Net.Http.Headers
Imports System.Security.Principal
Imports System.Timers
Imports System.Web.Http
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.LogItems
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Microsoft
Imports Owin
Imports GaldeLio.MyriadPlayoutCore6.MyriadCart
Imports System.Globalization.CultureInfo
Imports System.Runtime.ExceptionServices
Imports System.Windows
Imports NetSparkle
Imports System.Deployment.Application
Imports System.ServiceProcess
Imports Telerik.Windows
Imports System.Windows.Resources
Imports GaldeLio.MyriadPlayoutCore6.UI.ItemEventArgs
Imports GaldeLio.MyriadDatabaseCore6.Contacts
Imports GaldeLio.MyriadDatabaseCore6.LogEvents
Imports GaldeLio.MyriadDatabaseCore6.Grids
Imports GaldeLio.MyriadPlayoutCore6.WindowPreferences
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadDatabaseCore6.Sequences
Imports GaldeLio.MyriadPlayoutCore6.UI.LogCartEditorWindow.LogCartEditorWindowClosingEventArgs
Imports GaldeLio.MyriadDatabaseCore6.MetaData
Imports System.Windows.Controls

Partial Public Class Application
  Inherits System.Windows.Application
  Implements MyriadDatabaseCore6.IAppCallback
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Only records a metrics event and never cancels, so the exit continues; Task.CompletedTask just
  ''' satisfies the async signature.
  ''' </summary>
  Private Async Function SparkleHandler_PreparingToExitAsync(sender As Object, e As CancelEventArgs) As Task Handles SparkleHandler.PreparingToExitAsync
    Me.AppMetrics.TrackEvent("ExitForAutomaticUpdate")

    Await Task.CompletedTask
  End Function

  Private Async Function SparkleHandler_CloseApplicationAsync() As Task Handles SparkleHandler.CloseApplicationAsync

    ' Set before anything else so that ExitInProgress is already true while standby and shutdown
    ' run.
    ExitInProgress = True
    Try
      ' SetStandby is invoked through DispatchService and must finish before the async shutdown
      ' starts.
      DispatchService.Invoke(AddressOf SetStandby)

      Await ShutdownApplicationAsync()
    Catch ex As Exception
    Finally
      ' Sits in Finally, so the application shuts down even if standby or ShutdownApplicationAsync
      ' throws; such exceptions are swallowed.
      Me.Shutdown()
    End Try

  End Function

  ''' <summary>
  ''' Brings forward an existing log window for the station unless an additional window is
  ''' requested, otherwise builds, places and shows a new one, then jumps to the requested position.
  ''' </summary>
  Friend Async Sub StationDisplayLogViewEventHandler(sender As FrameworkElement, e As IViewTileLogEditable.DisplayLogViewEventArgs)
    If e IsNot Nothing Then

      ' A negative station id means no station was given, so the first active station is used.
      If e.StationId < 0 Then
        e.StationId = GetFirstActiveStationId()
      End If
      If Not e.OpenAsAdditionalWindow Then
        'Requested to open try to show existing window
        For Each openWindow In My.Application.Windows
          If TypeOf openWindow Is GaldeLio.MyriadPlayoutCore6.UI.LogWindow Then
            Dim existingLogWindow As GaldeLio.MyriadPlayoutCore6.UI.LogWindow = DirectCast(openWindow, GaldeLio.MyriadPlayoutCore6.UI.LogWindow)
            ' The double negative means the window's station equals the requested station.
            If Not existingLogWindow.LogView.StationId <> e.StationId Then
              Try
                If Not existingLogWindow.IsVisible Then
                  existingLogWindow.Show()
                End If
                If existingLogWindow.WindowState = WindowState.Minimized Then
                  existingLogWindow.WindowState = WindowState.Normal
                End If
                existingLogWindow.Focus()
              Catch ex As Exception
                'We may not be able to do that from each thread
              End Try

              ' Jump priority is a specific UTC time, then an item, then a sequence whose base is
              ' above zero. An existing window with none of these keeps its current position.
              If e.SpecificDateTimeUtc > Date.MinValue Then
                Await existingLogWindow.LogView.JumpToAsync(e.SpecificDateTimeUtc)
              ElseIf e.Item IsNot Nothing Then
                Await existingLogWindow.LogView.JumpToAsync(e.Item.ItemSequence, 1)
              ElseIf e.SpecificItemSequence.SequenceBase > 0 Then
                Await existingLogWindow.LogView.JumpToAsync(e.SpecificItemSequence, 0)
              End If
              ' The first matching window handles the request, so no new window is created.
              Exit Sub
            End If
          End If
        Next
      End If

      'Didn't find an existing window
      Dim mainWindow As Window = My.Application.MainWindow
      ' The feature flag is read for the resolved station id and passed to the window constructor.
      Dim singleStationEnabled As Boolean = Await e.Database.IsStationFeatureEnabledAsync(e.StationId, EnablerCodeFeaturesFlags.SingleStationLogsWindow)
      Dim lockToStation As Boolean = False

      ' Owning the window to the main window ties its lifetime and z-order to the main window.
      Dim logWindow1 As New GaldeLio.MyriadPlayoutCore6.UI.LogWindow(e.Database, e.StationId, lockToStation, singleStationEnabled, LogWindowPreferences) With {.Owner = mainWindow}
      With logWindow1
        .LogView.AutoJumpToNowOnStartup = False
        If lockToStation Then
          .LogView.LockToStationId = e.StationId
        End If
        My.Application.SetupViewTile(.LogView, e.Database, e.StationId)
        My.Application.SetupViewTile(.MediaPlayersView, e.Database, e.StationId)
      End With

      ' Placement rule: saved preferences with a positive width restore the last bounds, no
      ' preferences centre over the sender. Preferences with a width of 0 leave WPF's default
      ' placement.
      If LogWindowPreferences IsNot Nothing Then
        'Try to restore previous window position
        If LogWindowPreferences.LastPosition.Width > 0 Then
          logWindow1.Left = LogWindowPreferences.LastPosition.Left
          logWindow1.Top = LogWindowPreferences.LastPosition.Top
          logWindow1.Width = LogWindowPreferences.LastPosition.Width
          logWindow1.Height = LogWindowPreferences.LastPosition.Height
          'Make sure we are on a visible screen
          HelperWpf.EnsureWindowIsOnScreen(logWindow1)
        End If
      Else
        'centre window over button that displayed it
        HelperWpf.CenterOverElement(logWindow1, sender)
      End If

      ' Shown before jumping so the view is live when JumpToAsync runs.
      logWindow1.Show()

      If e.SpecificDateTimeUtc > Date.MinValue Then
        Await logWindow1.LogView.JumpToAsync(e.SpecificDateTimeUtc)
      ElseIf e.Item IsNot Nothing Then
        ' A new window jumps with offset 0 for an item, while an existing window uses 1.
        Await logWindow1.LogView.JumpToAsync(e.Item.ItemSequence, 0)
      ElseIf e.SpecificItemSequence.SequenceBase > 0 Then
        Await logWindow1.LogView.JumpToAsync(e.SpecificItemSequence, 0)
      Else
        ' Unlike the existing-window path, a new window with no target jumps to now, since
        ' AutoJumpToNowOnStartup was turned off above.
        Await logWindow1.LogView.JumpToNowAsync()
      End If

      AddHandler logWindow1.Unloaded, Sub(s, args)
                                        'Solution is not ideal as we want to detect routed event which is not the unload of the window (PreviewUnload but that does not seem to detect the close
                                        'application in a similar fashion to FrameworkElement.PreviewKeyDownEvent)
                                        'so we pick up a log window open after its parent has closed which results in the window hierarchy not being linked.
                                        'Unloading shouldn't happen within the constructor itself so it is likely sufficient to catch this when it unloads from its parent window
                                        Dim lw As LogWindow = DirectCast(s, LogWindow)
                                        Dim parent As Window = Window.GetWindow(lw)
                                      End Sub

    End If
  End Sub

  ''' <summary>
  ''' Runs each timer pass. An exception before the end skips _AppTimer.Start, so the timer is only
  ''' restarted by a pass that gets there.
  ''' </summary>
  Private Async Sub _AppTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _AppTimer.Elapsed
    Try

      ' Statistics are sent when the stopwatch has never been created or more than STATS_INTERVAL
      ' has passed.
      If (_TimeSinceLastStatisticsStopwatch Is Nothing OrElse _TimeSinceLastStatisticsStopwatch.Elapsed > STATS_INTERVAL) Then
        Dim properties As Dictionary(Of String, String) = New Dictionary(Of String, String)
        properties.Add("reason", "periodic")

        SendApplicationMetricsStatistics(properties)
      End If

      ' Debug cleanup runs at most once per UTC day and only after minute 8 of the hour. For
      ' example, a new day seen at 00:05 waits until the pass at 00:09.
      If ___BRDebug.DebugEnabled AndAlso (_LastDebugCleanupDateUtc = Date.MinValue OrElse Date.UtcNow.Date > _LastDebugCleanupDateUtc) Then
        If Date.UtcNow.Minute > 8 Then
          _LastDebugCleanupDateUtc = Date.UtcNow.Date
          ' The date is stamped before the cleanup call, which is not awaited, so a failing
          ' cleanup is not retried that day.
          ___BRDebug.CleanupAsync()
        End If
      End If
      If DirectoryDatabase IsNot Nothing AndAlso DirectoryDatabase.DirectorySettings IsNot Nothing AndAlso DirectoryDatabase.DirectorySettings.AutoRemoveLogEvents Then
        If _LastDirectoryHousekeepingDateUtc = Date.MinValue OrElse Date.UtcNow.Date > _LastDirectoryHousekeepingDateUtc Then
          ' Uses minute 12 rather than 8, so directory housekeeping falls on a later pass than
          ' debug cleanup.
          If Date.UtcNow.Minute > 12 Then
            _LastDirectoryHousekeepingDateUtc = Date.UtcNow.Date
            DirectoryDatabase.RunHouseKeepingAsync()
          End If
        End If
      End If

      Try
        'Loop through the active station list and get each to check actions

        Dim tasks As New List(Of Task)
        ' The station tasks are started from a snapshot of the dictionary, so changes to
        ' ActiveStations while they start do not disturb the loop.
        For Each asi In ActiveStations.Values.ToList
          tasks.Add(asi.AppPeriodicTimerTickAsync())
        Next
        If tasks.Any Then    'Need to do this as actioning a call event can change the list

          ' The inner Try means a failing station tick does not stop the timer from being
          ' restarted.
          Await Task.WhenAll(tasks)
        End If
      Catch ex As Exception
      End Try

      _AppTimer.Start()
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Async Sub, so callers cannot await the add or see its exceptions. If no directory database is
  ''' present, the event is dropped.
  ''' </summary>
  Public Async Sub AddEventToDirectoryAsync(eventItem As EventItem) Implements MyriadDatabaseCore6.IAppCallback.AddEventToDirectoryAsync
    If DirectoryDatabase IsNot Nothing Then
      With eventItem
        ' A contact reference of 0 means none was set, so the current user's reference is filled
        ' in.
        If .ContactReference = 0 And _CurrentUser IsNot Nothing Then
          .ContactReference = DirectCast(_CurrentUser, Directory6.Contact).Reference
        End If
      End With
      Await DirectoryDatabase.AddEventAsync(eventItem)
    End If
  End Sub

End Class
