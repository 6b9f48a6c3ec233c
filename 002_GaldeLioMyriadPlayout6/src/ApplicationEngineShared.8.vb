Imports System.Windows
Imports System.Windows.Interop
Imports System.Security.Permissions
Imports GaldeLio.Common6
Imports GaldeLio.Multimedia6
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Scheduler
Imports GaldeLio.MyriadPlayoutCore6.AutoPlayer
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.Local
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.SmoothStream6
Imports GaldeLio.Common6.DebugLogger
Imports GaldeLio.MyriadPlayoutCore6.UI.AutoPlayer
Imports Telerik.Windows.Controls
Imports System.Threading.Tasks
Imports Telerik.Windows.Controls.ChartView
Imports System.Net.Http
Imports Newtonsoft.Json
Imports GaldeLio.Licensing6
Imports GaldeLio.Multimedia6.AudioIO

Partial Public Class Application
  Inherits System.Windows.Application
  Implements System.ComponentModel.INotifyPropertyChanged, IAppCallback

  Friend Async Function CloseStationAsync(activeStation As ActiveStationInfo, reason As CloseStationReasonEnum, shuttingDown As Boolean) As Task(Of Boolean)

      DebugEnterFunction()
      If activeStation Is Nothing Then
        DebugExitFunction("Not a valid station")
        Return False
      End If

      'Variables to protect from race conditions
      Dim targetStationId As Integer = activeStation.StationInfo.StationId

#If DEBUG Then
      ' The Try exists only in DEBUG builds. In other builds any exception goes to the caller and
      ' the station may be left part closed.
      Try
#End If

      'Tests if we can close the station
      If Not shuttingDown AndAlso reason <> CloseStationReasonEnum.StationNotFound Then
        ' A running QAE blocks the close and returns False with nothing shut down. This check is
        ' skipped when the application is shutting down or the station was not found, so those
        ' paths always go on to close.
        If activeStation?.Qae IsNot Nothing AndAlso
           activeStation.Qae.QaeState.IsRunning Then Return False
      End If

      With My.Application
        ' The event is tracked even when the station turns out to be already closed.
        .AppMetrics.TrackEvent("CloseStation", Common6.Metrics.GetPropertiesFromPairsArray("reason", reason.ToString), Nothing)

        'Fast return if we have already closed this station
        If Not .ActiveStations.ContainsKey(targetStationId) Then
          ' An already removed station counts as a successful close, so repeated or overlapping
          ' calls return True without repeating the shutdown.
          DebugExitFunction(DatabaseResources.StationNotOpenText)
          Return True
        End If

        .AllMainWindows.OfType(Of IMainWindow).ToList.ForEach(Sub(w) w.ProcessStationClosing(activeStation))
        .AllMainWindows.ForEach(Sub(w) w.CloseMainWindow(True))

        'Close any other windows that are no longer valid due to database conditions
        'e.g. SegueEditor window
        For Each win As Window In .Windows
          If TypeOf win Is SegueEditorWindow Or
             TypeOf win Is LogWindow Or
             TypeOf win Is MediaReportWindow Or
             TypeOf win Is MyriadDatabaseCore6.UI.Reports.ReportWindow Or
             TypeOf win Is MyriadDatabaseCore6.UI.Scheduling.ScheduleLogWindow OrElse
             win.Owner Is MainWindow Then
            win.Close()
          End If
        Next
        'ScheduleLogWindow and show booking window will both set the owner to the main window if there is no other
        'relevant window, so close both instead of assigning to QAE window, which is deleted.

        Dim station As ActiveStationInfo = activeStation
        If station.Qae IsNot Nothing Then
          If station.Qae.QaeState.IsRunning Then
            ' A QAE can only still be running here if the check above was skipped. It is put into
            ' standby before it is terminated.
            station.Qae.ChangeToStandbyMode(IQae.ChangeModeReasonEnum.StationClose, True)
            station.Qae.TerminateQae()
          End If
          'Remove link between MyriadLog and the Qae state table
          'This ensures any logged events cease updating the database
          station.MyriadLog.QaeState = Nothing
          station.Qae = Nothing
        End If

        If station.AutoPlayerContext IsNot Nothing Then
          If station.AutoPlayerContext.AutoPlayerEngine IsNot Nothing Then
            ' The engine is stopped before it is disposed. The reference is then cleared so
            ' nothing later uses a disposed engine.
            Await station.AutoPlayerContext.AutoPlayerEngine.StopAsync()
            station.AutoPlayerContext.AutoPlayerEngine.Dispose()
            station.AutoPlayerContext.AutoPlayerEngine = Nothing
          End If
          station.AutoPlayerContext = Nothing
          ' The shared view model would otherwise keep the closed station's player context.
          My.Application.AutoPlayerViewModel.Context = Nothing
        End If

        If station.ExternalConnections IsNot Nothing Then
          For Each conn As MyriadConnectionBase In station.ExternalConnections
            Await conn.ShutdownAsync()
          Next
          station.ExternalConnections?.Clear()
        End If


        If station.SplitManager IsNot Nothing Then
          'Broadcast subclasses override shutdownAsynch to send removed to all connected clients
          Await station.SplitManager.ShutdownAsync
          ' Only a SplitManager has a remote split master link to drop. Other split manager types
          ' are just shut down.
          If TypeOf station.SplitManager Is SplitManager Then
            Dim spMaster As SplitManager = station.SplitManager
            If spMaster.RemoteSplitMasterConnection IsNot Nothing Then
              Await spMaster.RemoteSplitMasterConnection.DisconnectAsync
            End If
          End If
          station.SplitManager = Nothing
        End If

        If station.OnAir IsNot Nothing Then
          If station.OnAir.IsController Then
            'might be better to do this in OnAir Controls, so that it releases OnAir control if it
            'stops being the controller
            station.OnAir.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.StationClosed, False)
          End If
          station.OnAir.DatabaseNotificationsEnabled = False
          station.OnAir = Nothing
        End If

        ' The application-wide media engine is left running; only an engine owned by this station
        ' is terminated.
        If station.MediaEngine IsNot My.Application.MediaEngine Then
          Await TerminateMediaEngineAsync(station.MediaEngine)
          station.MediaEngine = Nothing
        End If

        'Close all remaining connections
        Await station.CloseConnectionsAsync

        'Should break esa ref loops and allow gc of station object tree
        '(if there are no remaining references external to this app)
        station = Nothing

        ' targetStationId is used from here on because station has been set to Nothing.
        SharedWebServiceHost?.SendStationClosed(targetStationId)
#If TELERIK_WORKAROUND10 Or TELERIK_WORKAROUND11 Then
        If .MainWindow IsNot Nothing AndAlso .MainWindow.IsLoaded AndAlso TypeOf .MainWindow Is MainWindow Then
          CType(.MainWindow, MainWindow).StationClosing(targetStationId)
        End If
#End If
        'once this method is complete, all I/O stuff should be closed down

        'Remove references to this station before deallocation to solve various problems with ownership references
        .MixerInterface = Nothing

        'Remove from active stations
        .RemoveActiveStation(targetStationId)

        'Remove any references in any open tiles
        If My.Application?.ActiveTiles IsNot Nothing Then
          'Prevent ActiveTiles collection changing while enumerating with the ToList call
          Dim actTilesCopy As List(Of IViewTile) = My.Application.ActiveTiles.
            Where(Function(t) TypeOf t Is IViewTileDatabaseBasic OrElse
                              TypeOf t Is IViewTileDatabase OrElse
                              TypeOf t Is IViewTileSplitStation OrElse
                              TypeOf t Is IViewTileSplitManager OrElse
                              TypeOf t Is IViewTileStation OrElse
                              TypeOf t Is IViewAutoPlayer).ToList

          If actTilesCopy IsNot Nothing AndAlso actTilesCopy.Count > 0 Then
            For Each viewTile As IViewTile In actTilesCopy

              Dim viewQae As IViewTileQae = TryCast(viewTile, IViewTileQae)
              If viewQae IsNot Nothing Then
                With viewQae
                  ' A tile is cleared only when it shows this station; tiles for other stations
                  ' keep their references.
                  If .StationId = targetStationId Then .Qae = Nothing
                End With
              End If

              Dim viewAutoPlayer As IViewAutoPlayer = TryCast(viewTile, IViewAutoPlayer)
              If viewAutoPlayer IsNot Nothing Then
                ' AutoPlayer views have no StationId check, so every one loses its view model.
                ' This matches the shared AutoPlayerViewModel, whose Context was cleared above.
                viewAutoPlayer.ViewModel = Nothing
              End If

              Dim viewSplit As IViewTileSplitStation = TryCast(viewTile, IViewTileSplitStation)
              If viewSplit IsNot Nothing Then
                With viewSplit
                  If .StationId = targetStationId Then .SplitPlayer = Nothing
                End With
              End If

              Dim viewSplitManager As IViewTileSplitManager = TryCast(viewTile, IViewTileSplitManager)
              If viewSplitManager IsNot Nothing Then
                With viewSplitManager
                  If .StationId = targetStationId Then .SplitManager = Nothing
                End With
              End If

              If TypeOf viewTile Is IViewTileStation Then
                With CType(viewTile, IViewTileStation)
                  If .StationId = targetStationId Then
                    ' Both ids are reset so the tile no longer matches the closed station.
                    .StationId = -1
                    .AttributesStationId = 0
                  End If
                End With
              End If

            Next
          End If

        End If

        ' Main windows are told about the close only after the station has left ActiveStations and
        ' the tiles.
        .AllMainWindows.OfType(Of IMainWindow).ToList.ForEach(Sub(w) w.ProcessStationClosed(targetStationId))
        UpdateLicenseManagerAppData()
        ' Message boxes stay suppressed after this method; nothing here sets the flag back.
        .SuppressApplicationMessageBoxes = True
        'This will close the database and call back to databaseClosed() to tidy up the database objects
        'on the main class
        activeStation.Terminate()

      End With
#If DEBUG Then
      Catch ex As Exception
        ' Only DEBUG builds show this message. Afterwards the method still returns True.
        System.Windows.MessageBox.Show(Application.Current.Windows(0), "Error 285: " & ex.Message & vbNewLine & " Please quit and restart the application as soon as possible to prevent data issues.", "Error closing station", MessageBoxButton.OK, MessageBoxImage.Error)
      End Try
#End If
      DebugExitFunction()
      Return True

  End Function
End Class
