' Handles the main window's station-settings commands: editing station settings and database
' attributes through dialogs, reloading settings from the database, and opening the item-history
' window. The edit and reload paths both end in LoadStationSettingsAsync, which re-applies the
' current settings to a station's live encoder, OCP and split-manager connections. Connections are
' released and then re-requested only when the station's on-air role is controller. After any
' change, delegate command CanExecute states are raised again so that window commands reflect the
' new configuration.
Imports Prism.Logging
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Networks
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Localisation
Imports GaldeLio.Licensing6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.Networking
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OnAirControl
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Prerecords
Imports GaldeLio.MyriadMediaEngineCore6.Sources
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayout6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.Events
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.ObjectPanels.LogSheets
Imports GaldeLio.Publishing6
Imports GaldeLio.Publishing6.UI
Imports GaldeLio.SmoothStream6
Imports GongSolutions.Wpf.DragDrop
Imports NetSparkle
Imports NetSparkle.Enums
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.RibbonView
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6.Utilities
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadPlayout6.ObjectPanels
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.MyriadCore6.Database
Imports GaldeLio.MyriadMediaEngineCore6.UI.LogSheets
Imports GaldeLio.MyriadMediaEngineCore6.UI.ObjectPanels
Imports System.Windows.Controls.Primitives
Imports Microsoft.Web.WebView2.Core
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports NetSparkle.UI.WPF
Imports GaldeLio.SmoothStreamEngineCore6
Imports System.Web.Http
Imports GaldeLio.MyriadCore6.Logging
Imports GaldeLio.Licensing6.Common
Imports GaldeLio.Licensing6.Exceptions
Imports System.Windows.Controls.Ribbon
Imports GaldeLio.MyriadCoreGrpc6
Imports GaldeLio.MyriadCoreGrpc6.Logging
Imports GaldeLio.MyriadCore6.Scripting.Classes
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Partial Friend Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged
    Implements IDropTarget
    Implements IMainWindow
    ''' <summary>
    ''' Does nothing when the station has no active info. Settings are re-applied and command states
    ''' refreshed only when the dialog returns True, so a cancelled dialog leaves the connections
    ''' untouched.
    ''' </summary>
    Private Async Sub ExecuteEditStationStationSettingsAsync(activeStation As MainWindowActiveStation)

        If activeStation?.ActiveStationInfo Is Nothing Then Exit Sub
        Dim app As Application = My.Application

        If Await DbCoreUIShared.DisplayStationSettingsAsync(Me, app.MyriadDatabase, activeStation.ActiveStationInfo.StationInfo.StationId) Then
            Await LoadStationSettingsAsync(activeStation)
            HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
        End If
        app = Nothing
    End Sub

    Private Async Sub ExecuteEditDatabaseAttributesAsync(activeStation As MainWindowActiveStation)

        ' A missing station leaves stationId at 0, and the attributes dialog is still shown with
        ' that value.
        Dim stationId As Integer = 0
        If activeStation?.ActiveStationInfo IsNot Nothing Then stationId = activeStation.ActiveStationInfo.StationInfo.StationId
        Dim app As Application = My.Application

        If Await GaldeLio.MyriadDatabaseCore6.UI.DbCoreUIShared.DisplayStationAttributesAsync(Me, app.MyriadDatabase, stationId) Then
            If My.Application.DirectoryDatabase IsNot Nothing Then
                ' This call is not awaited, so the item counts below are re-read without waiting
                ' for the directory event to be written.
                My.Application.AddEventToDirectoryAsync(New EventItem(CInt(DirectoryEventClassificationEnum.System), CInt(DirectoryEventSubClassificationEnum.StationSettings), String.Empty, DirectoryEventStatusEnum.Debug))
            End If
            ' Item counts are re-read for the family of every open station, not only for the one
            ' that was passed in.
            For Each activeStation1 In ActiveStations
                If activeStation1?.ActiveStationInfo IsNot Nothing Then
                    app.MyriadDatabase.ScheduleStorage.ReadStationsItemCounts(activeStation1.ActiveStationInfo.StationInfo.FamilyStationId, False)
                End If
            Next
        End If
        app = Nothing

    End Sub

    ''' <summary>
    ''' RefreshStationSettings runs first so that GetStationSettings inside LoadStationSettingsAsync
    ''' returns the freshly read copy. Reversing the two calls would re-apply the old settings.
    ''' Without station info, nothing happens and no message is shown.
    ''' </summary>
    Private Async Sub ExecuteReloadStationSettingsAsync(activeStation As MainWindowActiveStation)

        If activeStation?.ActiveStationInfo IsNot Nothing Then
            MyriadDatabase.RefreshStationSettings(activeStation.ActiveStationInfo.StationInfo.StationId, False)
            Await LoadStationSettingsAsync(activeStation)
            My.Application.MyriadDatabase.ScheduleStorage.ReadStationsItemCounts(activeStation.ActiveStationInfo.StationInfo.FamilyStationId, False)
            HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
            MessageBox.Show(My.Resources.PlayoutStringResources.StationSettingsReloadedFromDatabaseText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If

    End Sub

    ''' <summary>
    ''' Re-applies a station's current settings to its running connections. Only the first encoder
    ''' and the first OCP connection are updated in place. A change in how many of them exist only
    ''' produces a message asking the user to reopen the station.
    ''' </summary>
    Private Async Function LoadStationSettingsAsync(activeStation As MainWindowActiveStation) As Task
        Dim encoderSettings As List(Of SettingsBase)

        If activeStation?.ActiveStationInfo Is Nothing Then Exit Function

        Dim activeInfo As ActiveStationInfo = activeStation.ActiveStationInfo
        ' When OnAir is Nothing the station counts as a non-controller. Its connections are then
        ' released but never requested again here.
        Dim isController As Boolean = activeInfo.OnAir IsNot Nothing AndAlso activeInfo.OnAir.IsController
        Dim setings As StationSettings = My.Application.MyriadDatabase.GetStationSettings(activeInfo.StationInfo.StationId, False)
        ' now apply to encoders

        If setings IsNot Nothing Then
            ' Only enabled encoder connections are counted. For example, two configured encoders
            ' with one disabled give a count of 1.
            encoderSettings = setings.Connections.Where(Function(c) c.ConnectionType = ConnectionTypeEnum.BRServiceEncoder1 AndAlso c.EffectiveEnabled).ToList()

            ' For example, a station opened with one encoder whose settings now list two triggers
            ' the reopen message, and only the first encoder is updated.
            If activeInfo.Encoders.Count <> encoderSettings.Count Then
                MessageBox.Show(My.Resources.PlayoutStringResources.YouWillNeedToReOpenStationForAllChangesToEncoderConnectionsToTakeEffectText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            End If
            ' The connection is released even when no enabled settings remain. In that case it
            ' stays released and keeps its previous Settings.
            If activeInfo.Encoders?.FirstOrDefault() IsNot Nothing Then
                Dim encConn As BREncoder1ServiceConnection = activeInfo.Encoders?.FirstOrDefault
                Await encConn.ReleaseConnectionAsync(ReleaseReasonEnum.SettingsChanged)
                If encoderSettings.Count > 0 Then
                    encConn.Settings = encoderSettings.FirstOrDefault
                    ' The new settings come from the enabled-only list, so EffectiveEnabled is
                    ' True here. In practice, reconnection depends on isController.
                    If encConn.Settings.EffectiveEnabled And isController Then encConn.RequestConnection(False)
                End If
                encConn = Nothing
            End If

            ' Same release, reassign and reconnect sequence as the encoder above, applied to the
            ' first Myriad OCP6 connection.
            Dim ocpSettings As List(Of SettingsBase) = setings.Connections.Where(Function(c) c.ConnectionType = ConnectionTypeEnum.MyriadOCP6 AndAlso c.EffectiveEnabled).ToList()

            If activeInfo.Ocps.Count <> ocpSettings.Count Then
                MessageBox.Show(My.Resources.PlayoutStringResources.YouWillNeedToReOpenStationForAllChangesToMyriadOcpConnectionsToTakeEffectText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            End If
            If activeInfo.Ocps?.FirstOrDefault IsNot Nothing Then
                Dim ocpConn As Ocp6Connection = activeInfo.Ocps?.FirstOrDefault
                Await ocpConn.ReleaseConnectionAsync(ReleaseReasonEnum.SettingsChanged)

                If ocpSettings.Count > 0 Then
                    ocpConn.Settings = ocpSettings.FirstOrDefault
                    If ocpConn.Settings.EffectiveEnabled And isController Then ocpConn.RequestConnection(False)
                End If
                ocpConn = Nothing
            End If
        End If

        ' This runs even when the station settings could not be read. The split manager keeps its
        ' existing Settings and just goes through a release and reconnect cycle.
        If activeInfo.SplitManager IsNot Nothing Then
            Dim smConn As ISplitManager = activeInfo.SplitManager
            Await smConn.ReleaseConnectionAsync(ReleaseReasonEnum.SettingsChanged)
            If smConn.Settings.EffectiveEnabled AndAlso isController Then smConn.RequestConnection(False)
            smConn = Nothing
        End If

        ' Every SmartInfo engine in the application sets up its internet services again, not just
        ' those tied to this station. ToList iterates over a snapshot of the engine collection.
        If My.Application.SmartInfoEngines IsNot Nothing Then
            My.Application.SmartInfoEngines.Engines.Values.ToList.ForEach(Sub(se As SmartInfoEngine)
                                                                            se?.SetupInternetServices(False)
                                                                        End Sub)
        End If

        ' Resets the schedule-ahead next-check timing after the new settings have been applied.
        activeInfo.ResetScheduleAheadNextCheckDue()
        activeInfo = Nothing
    End Function

    ''' <summary>
    ''' Falls back to the first active station, and uses station id 0 when no station is available.
    ''' History is loaded under a wait cursor before the window is shown. The window is owned by and
    ''' centred over the main window, and is shown modeless, so this method returns while it stays
    ''' open.
    ''' </summary>
    Private Async Sub ShowItemHistories(station As MainWindowActiveStation)

        WindowWatcher.TrackEvent("ShowItemHistories")
        Using _waitCursor As WaitCursor = New WaitCursor
            If station Is Nothing Then station = FirstActiveStation
            Dim stationNo As Integer = If(station?.ActiveStationInfo?.StationInfo IsNot Nothing, station.ActiveStationInfo.StationInfo.StationId, 0)
            Dim _predictedItemsWindow = New GaldeLio.MyriadPlayoutCore6.UI.MediaItemHistoryWindow(MyriadDatabase, stationNo, CType(My.Application, IAppCallback))
            _predictedItemsWindow.Owner = Me
            HelperWpf.CenterOverElement(_predictedItemsWindow, Me)
            Await _predictedItemsWindow.LoadInformationAsync(False)
            _predictedItemsWindow.Show()
            _predictedItemsWindow = Nothing
        End Using
    End Sub
End Class
