' Handles this main window's ribbon buttons, test toggles and commands. Diagnostic toggle handlers
' only reset their matching running flag to False when unchecked. Each ribbon command is a
' read-only Prism DelegateCommand property paired with a private can-execute check and an execute
' method. The checks read the current user's permissions or whether any station is active. The
' execute methods resolve a station, usually falling back to the first active one, and then open a
' modal dialog or a modeless window owned by this window. Most report and window actions record a
' tracking event through _WindowWatcher before the window opens.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Web.Http
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI.Adverts
Imports GaldeLio.MyriadDatabaseCore6.UI.Reports
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayout6.ItemEditing
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GongSolutions.Wpf.DragDrop
Imports GongSolutions.Wpf.DragDrop.Utilities
Imports Microsoft.AspNet.SignalR
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports NetSparkle.NetSparkleUpdater
Imports Prism.Commands
Imports Telerik.Windows.Controls

Partial Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged
    Implements IDropTarget
    Implements IMainWindow


#Region "Statistics Collection"

    ' This code helps to collect metrics on how the application is being used and performing
    ' in the live environment.

#End Region

#Region "Renew Main Window Logs"

    ''' <summary>
    ''' Gets every notification type in the global notification class and, for each one, builds its
    ''' parameter dictionary using the placeholder arguments "AAA" to "DDD". It then serializes that
    ''' dictionary to JSON with Newtonsoft.
    ''' </summary>
    Private Sub DoTestButtonButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles DoTestButton.Click

        Dim allNotificationTypes As List(Of Notifications.NotificationTypeEnum) = GaldeLio.MyriadDatabaseCore6.Notifications.Subscription _
            .GetAllNotificationTypesForClass(GaldeLio.MyriadDatabaseCore6.Notifications.NotificationClassEnum.GlobalNotificationClass)


        For Each notification In allNotificationTypes


            ' The four placeholder strings are passed in the same order for every notification
            ' type, so each type is formatted with identical inputs.
            Dim notificationParams As XMLObjectDictionary = Notifications.Manager.GetNotificationParams(notification, "AAA", "BBB", "CCC", "DDD")

            Dim output As String = JsonConvert.SerializeObject(notificationParams)

            If output = "" Then

            End If


        Next


    End Sub

#End Region

#Region "Ducking"

    ''' <summary>
    ''' Checking the toggle ducks all players to the ducked volume percentage held in the database
    ''' player-volume settings. Unchecking it passes False with 100, which returns the players to
    ''' full level.
    ''' </summary>
    Private Sub DoTestVolScaleButton_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles DoTestVolScaleButton.Checked
        MediaEngine.SetPlayersDucked(True, MyriadDatabase.DatabaseSettings.PlayerVolumes.GetDuckedVolumeAsPercent)
    End Sub

    Private Sub DoTestVolScaleButton_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles DoTestVolScaleButton.Unchecked
        MediaEngine.SetPlayersDucked(False, 100)
    End Sub

#End Region

#Region "Telerik Color Testing"

    ''' <summary>
    ''' Swaps the Telerik theme between Light and Dark in the application's merged resource
    ''' dictionaries. Any other current theme value matches neither case, so SetTheme is skipped but
    ''' UpdateTheme still runs.
    ''' </summary>
    Private Sub ColorTestButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ColorTestButton.Click

        Select Case TelerikMethods.Current.Theme
            Case TelerikMethods.ThemeEnum.Light
                TelerikMethods.SetTheme(TelerikMethods.ThemeEnum.Dark, My.Application.Resources.MergedDictionaries)
            Case TelerikMethods.ThemeEnum.Dark
                TelerikMethods.SetTheme(TelerikMethods.ThemeEnum.Light, My.Application.Resources.MergedDictionaries)
        End Select

        ' Runs only after the merged dictionaries have been swapped, so the application works from
        ' the newly selected theme resources.
        My.Application.UpdateTheme()

    End Sub

#End Region

#Region "Reset X-Keys"

    Private Sub ResetXKeysButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ResetXKeysButton.Click

        Dim xkm = My.Application.XKeysManager

        ' With no X-Keys manager there are no devices to reset, so the click does nothing.
        If xkm Is Nothing Then Exit Sub

        ' List.ForEach visits every registered device in turn. An empty device list leaves nothing
        ' changed.
        xkm.XKeyDevices.ForEach(Sub(keyboard)
                                    ' clearLeds:=True clears the LEDs and sets up the buttons on every listed device.
                                    keyboard.SetupButtons(clearLeds:=True)
                                End Sub)

    End Sub

#End Region

#Region "Login/Out"

#End Region

#Region "Test Enablers"


    ''' <summary>
    ''' Unchecking clears only the run flag; no other teardown happens in this handler.
    ''' </summary>
    Private Sub TestMediaEditButton_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles TestMediaEditButton.Unchecked
        _TestMediaEditRunning = False
    End Sub


    Private Sub TestEnablerButton_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles TestEnablerButton.Unchecked
        ' The guard skips a redundant write; the flag ends up False either way.
        If _TestEnablersRunning Then
            _TestEnablersRunning = False
        End If
    End Sub

#End Region

#Region "Login/Out"

    ''' <summary>
    ''' Clears only the login/out test flag when the toggle is unchecked.
    ''' </summary>
    Private Sub TestLoginOutButton_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles TestLoginOutButton.Unchecked
        _LoginOutTestRunning = False
    End Sub

#End Region

#Region "ChangeLayout"


    ''' <summary>
    ''' Clears only the change-layout test flag when the toggle is unchecked.
    ''' </summary>
    Private Sub TestChangeLayoutButton_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles TestChangeLayoutButton.Unchecked
        _ChangeLayoutTestRunning = False
    End Sub

#End Region

#Region "Playout/MediaEngine Settings Management"

    ''' <summary>
    ''' Always returns True, so the playout settings command is never disabled by this check.
    ''' </summary>
    Private Function CanExecuteEditPlayoutSettings() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Both settings commands take a MainWindow as their command parameter.
    ''' </summary>
    Public Property PlayoutSettingsCommand As DelegateCommand(Of MainWindow)
    Public Property MediaEngineSettingsCommand As DelegateCommand(Of MainWindow)


    ''' <summary>
    ''' Always returns True; canExecute starts True and is never changed before it is returned.
    ''' </summary>
    Private Function CanExecuteEditMediaEngineSettings() As Boolean

        Dim canExecute = True

        Return canExecute

    End Function
    ''' <summary>
    ''' Builds the dialog parameters from the current media engine and shows the settings dialog
    ''' modally over this window. If the dialog reports success, it records a directory event when a
    ''' directory database exists and then asks the user to restart.
    ''' </summary>
    Private Sub ExecuteEditMediaEngineSettings()

        Dim settingsParams As New MediaEngineSettingsWindow.SettingsWindowParams

        Dim engine = My.Application.MediaEngine
        ' Only a remote player engine passes its current player list and player order into the
        ' dialog; for other player types these parameters stay unset.
        If engine.PlayersType = MediaEngine.PlayerTypeEnum.Remote Then

            settingsParams.RemotePlayers = engine.Settings.Players
            settingsParams.RemotePlayerOrders = engine.Settings.PlayerOrders

        End If

        ' The flag is ORed into Flags so any bits already set on the parameters are kept.
        If My.Application.AllowedFeatures.AutoPlayer Then

            ' Prevent login and logout from existing as user should only login and logout through Myriad 5.
            settingsParams.Flags = settingsParams.Flags Or MediaEngineSettingsWindow.DisplaySettingsFlags.NoLoginLogoutControls

        End If

        ' Loads the profile from the application-common profile directory under the engine's
        ' current profile name.
        Dim settingsWindow As Window = New MediaEngineSettingsWindow(MediaEngineSettings.LoadProfileAppTypeEnum.AppCommonProfileDirectory, settingsParams,
                                                                     My.Application.MediaEngine.Settings.ProfileName,
                                                                     "")
        settingsWindow.Owner = Me
        ' ShowDialog returns a nullable Boolean. "If retVal" treats both Nothing and False as not
        ' confirmed, so only an explicit True continues.
        Dim retVal As Boolean? = settingsWindow.ShowDialog()

        If retVal Then

            ' The event is sent only when a directory database is configured. The async call is
            ' not awaited, so the restart message appears without waiting for it.
            If My.Application.DirectoryDatabase IsNot Nothing Then
                My.Application.AddEventToDirectoryAsync(New EventItem(2001, 2, "", DirectoryEventStatusEnum.Success))
            End If

            MessageBox.Show(GeneralResources.YouMayNeedToRestartThisApplicationText,
                            ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)

        End If

    End Sub


#End Region

#Region "Licensing"

    Public ReadOnly Property DisplayLicensingCommand As DelegateCommand

    Private Function CanDisplayLicenseManager() As Boolean
        ' A missing user gives False straight away. A missing permissions or General object makes
        ' the null-conditional chain yield Nothing, which becomes False when assigned to the
        ' Boolean.
        Dim retval As Boolean = CurrentUser IsNot Nothing AndAlso CurrentUser?.MyriadPermissions?.General?.CanEditApplicationSettings
        Return retval
    End Function
    ''' <summary>
    ''' Shows license details modally, then re-reads the license type once the dialog closes. If no
    ''' suitable license remains, it marks the exit as in progress and shuts the application down
    ''' with exit code 97.
    ''' </summary>
    Private Sub DisplayLicenseManager()

        Dim licenseWindow = New LicenseDetailsWindow(My.Application.LicenseManager, My.Application.LicensedAppDetails)
        licenseWindow.Owner = Me
        licenseWindow.ShowDialog()

        ' The null-conditional skips the license re-check entirely when there is no license
        ' manager.
        If My.Application?.LicenseManager IsNot Nothing Then
            If My.Application.LicenseManager.LicenseType = LicenseTypeEnum.NoSuitableLicense Then
                ' We lost our license!

                My.Application.ExitInProgress = True
                Application.Current.Shutdown(97)

            End If
        End If

    End Sub


#End Region

#Region "MainWindow Ribbon Options"

#Region "Item Browser"

    Public ReadOnly Property DisplayMediaBrowserCommand As DelegateCommand


    Private Sub DisplayMediaBrowser()

        Dim stationId = My.Application.GetFirstActiveStationId()
        ' Max clamps any negative station id to 0. For example, -1 becomes 0 while 3 stays 3. The
        ' browser is limited to audio content.
        DbCoreUIShared.ShowSharedMediaBrowser(My.Application.MyriadDatabase, Max(stationId, 0), My.Application.CurrentUser,
                                              Me, DbCoreUIShared.GenericTileFlagsEnum.None, MediaContentTypesEnum.Audio)


    End Sub

#End Region

#Region "Item Importing"

    Public ReadOnly Property OpenImportWizardCommand As DelegateCommand


#End Region

    Public ReadOnly Property DisplayMediaPreviewCommand As DelegateCommand

    Private Sub DisplayMediaPreview()

        ' Opens a preview for the first active station with a second argument of 0.
        ' ForcePopupWindow makes it show as a popup window.
        My.Application.PreviewMediaItemHandler(Nothing, New IViewTileMediaPreviewSource.PreviewMediaItemEventArgs(My.Application.GetFirstActiveStationId(), 0) With {.ForcePopupWindow = True})

    End Sub


    ''' <summary>
    ''' Enabled only when a database is present, the current user has permissions, and those
    ''' permissions hold at least one media-item write range. An empty range list disables the
    ''' import wizard.
    ''' </summary>
    Private Function CanOpenImportWizard() As Boolean
        If MyriadDatabase Is Nothing Then
            Return False
        ElseIf MyriadDatabase.CurrentUser?.MyriadPermissions Is Nothing Then
            Return False
        Else
            Return MyriadDatabase.CurrentUser.MyriadPermissions.MediaItems.WriteRanges.Count > 0
        End If
    End Function


    ''' <summary>
    ''' Creates and show the UpdateMediaMetaDataWindow
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property OpenUpdateMediaMetadataWizardCommand As DelegateCommand

#Region "Manage Media Info Popup Window"


    ''' <summary>
    ''' Opens Manage Media Info window
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property DisplayManageMediaInfoCommand As DelegateCommand

    ''' <summary>
    ''' Always returns True, so the Manage Media Info command is never disabled by this check.
    ''' </summary>
    Private Function CanDisplayManageMediaInfo() As Boolean
        Return True
    End Function

#End Region

#Region "Advert Management"

    Public ReadOnly Property DisplayAdvertManagementCommand As DelegateCommand(Of MainWindowActiveStation)
    ''' <summary>
    ''' Always returns True, so advert management is offered even when no station is passed.
    ''' </summary>
    Private Function CanDisplayAdvertManagement(station As MainWindowActiveStation) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Uses the passed station's id first, then the first active station's id, and falls back to 0
    ''' when neither has station info.
    ''' </summary>
    Private Sub DisplayAdvertManagement(station As MainWindowActiveStation)

        Dim stationId As Integer = 0

        If station?.ActiveStationInfo?.StationInfo IsNot Nothing Then
            stationId = station.ActiveStationInfo.StationInfo.StationId
        ElseIf ActiveStations?.FirstOrDefault?.ActiveStationInfo?.StationInfo IsNot Nothing Then
            stationId = ActiveStations.FirstOrDefault.ActiveStationInfo.StationInfo.StationId
        End If
        Dim vm As New Adverts.AdvertManagementWindow(My.Application.MyriadDatabase, stationId)
        vm.Owner = Me
        ' The window is centered over this one before the view tile is set up, and Show opens it
        ' modeless, so the main window stays usable.
        HelperWpf.CenterOverElement(vm, Me)

        My.Application.SetupViewTile(vm, My.Application.MyriadDatabase, stationId)

        vm.Show()

    End Sub

#End Region

#Region "Reports"

    Public ReadOnly Property DisplayPlayLogsReportCommand As DelegateCommand


    ''' <summary>
    ''' Records a tracking event, then opens a modeless play-logs report window centered over this
    ''' window.
    ''' </summary>
    Private Sub DisplayPlayLogsReport()

        _WindowWatcher.TrackEvent("DisplayPlayLogsReport")

        Dim reportWindow As Window = New PlayLogsReportWindow(MyriadDatabase)
        reportWindow.Owner = Me
        HelperWpf.CenterOverElement(reportWindow, Me)
        reportWindow.Show()

    End Sub


    Public ReadOnly Property DisplayMostPlayedItemsReportCommand As DelegateCommand(Of [Nullable](Of MyriadItemTypes))

    ''' <summary>
    ''' A missing item type widens the report to all property types.
    ''' </summary>
    Private Sub DisplayMostPlayedItemsReport(itemType As [Nullable](Of MyriadItemTypes))

        If itemType Is Nothing Then
            itemType = MyriadItemTypes.AllPropsTypes
        End If
        ' By this point itemType is always set, so the tracking tag carries the type's name.
        _WindowWatcher.TrackEvent("DisplayMostPlayedItemsReport",
                                  {"ItemType", If(itemType Is Nothing, "", itemType.ToString)})
        ' The station id is clamped to at least 0 before it is passed to the report.
        ReportManagement.RunMostPlayedReport(Me, Max(My.Application.GetFirstActiveStationId(), 0), itemType)

    End Sub


    Public ReadOnly Property DisplayGraphicalMediaStatisticsCommand As DelegateCommand

    Private Sub DisplayGraphicalMediaStatistics()

        ' A fresh StackTrace is captured inside this method, so the caller type is worked out from
        ' the frames that led to this execute call.
        Dim ct As DelegateCommandCallerTypeEnum = DbCoreUIShared.GetDelegateCommandCallerType(New StackTrace)

        Dim headerProperties As New Dictionary(Of String, String) From {
            {"callerType", ct.ToString}
        }
        _WindowWatcher.TrackEvent("DisplayGraphicalMediaStatistics", headerProperties)

        ' This generates the report for all active stations.
        ReportManagement.RunGraphicalMediaStatisticsReport(Me, My.Application.ActiveStations.Values.FirstOrDefault?.StationInfoViewModel)

    End Sub

    Public ReadOnly Property DisplayMediaReportCommand As DelegateCommand

    ''' <summary>
    ''' Always returns True, so the media report command is never disabled by this check.
    ''' </summary>
    Private Function CanExecuteDisplayMediaReport() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The wait cursor is held only while the window is built and shown. Show is modeless, so the
    ''' cursor is released as soon as the window appears.
    ''' </summary>
    Private Sub DisplayMediaReport()

        _WindowWatcher.TrackEvent("DisplayMediaReport")

        Using waitCursor As New WaitCursor

            Dim win As MediaReportWindow
            ' The id passed to the window constructor is clamped with Math.Max so it never goes
            ' below 0.
            Dim stationId = My.Application.GetFirstActiveAttributesStationId
            win = New MediaReportWindow(MyriadDatabase, Math.Max(0, stationId), CurrentUser)
            win.Owner = Me
            HelperWpf.CenterOverElement(win, Me)
            My.Application.SetupViewTile(win.MediaLibraryControl, _MyriadDatabase, stationId)
            ' Restores the tile preferences saved from the previous media report window.
            ' SaveMediaReportWindowState writes them back when this window unloads.
            win.MediaLibraryControl.TilePreferences = My.Application.MediaReportWindowPreferences
            ' The following is done so that the date filtering in the report is not overridden by config settings.
            If win.MediaLibraryControl.ViewModel.SearchMediaParams IsNot Nothing Then
                win.MediaLibraryControl.ViewModel.SearchMediaParams.BypassDateHourRestrictions = True
            End If

            ' The handler is attached before Show so the preferences are captured when this window
            ' instance unloads.
            AddHandler win.Unloaded, AddressOf SaveMediaReportWindowState
            win.Show()

        End Using

    End Sub

    ''' <summary>
    ''' Runs on the media report window's Unloaded event and copies its tile preferences to the
    ''' application, where the next report window reads them.
    ''' </summary>
    Private Sub SaveMediaReportWindowState(sender As Object, e As RoutedEventArgs)

        Dim win As MediaReportWindow = CType(sender, MediaReportWindow)
        ' Must take a copy of the stateGroup as it is unregistered from reverting at close time.
        My.Application.MediaReportWindowPreferences = win.MediaLibraryControl.TilePreferences

    End Sub

    Public ReadOnly Property DisplayMediaFutureMovesCommand As DelegateCommand

    Private Function CanDisplayMediaFutureMoves() As Boolean
        ' The nullable permission flag counts as enabled only when it is True; Nothing anywhere in
        ' the chain returns False.
        If CurrentUser?.MyriadPermissions?.General?.CanSetMediaItemScheduling Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Records a tracking event tagged with the caller type and then runs the future-moves report.
    ''' </summary>
    Private Sub DisplayMediaFutureMoves()

        Dim ct As DelegateCommandCallerTypeEnum = DbCoreUIShared.GetDelegateCommandCallerType(New StackTrace)

        Dim headerProperties As New Dictionary(Of String, String) From {
            {"callerType", ct.ToString}
        }
        _WindowWatcher.TrackEvent("DisplayMediaFutureMoves", headerProperties)

        ' This generates the report for all active stations.
        ReportManagement.RunMediaFutureMovesReport(Me)

    End Sub

    Public ReadOnly Property RunScheduleWarningsReportCommand As DelegateCommand

    Private Function CanExecuteRunScheduleWarningsReport() As Boolean
        ' The execute method reads the first active station without a null check, so this count
        ' check is what keeps an empty station list from reaching it.
        Return ActiveStations.Count > 0
    End Function
    Private Sub ExecuteRunScheduleWarningsReport()

        ' Uses the log of the first active station only.
        ReportManagement.RunScheduleWarningsReport(Me, ActiveStations.FirstOrDefault.ActiveStationInfo.MyriadLog)

    End Sub


    Public ReadOnly Property RunScheduledLogListenerRequestsReportCommand As DelegateCommand

    Private Function CanExecuteRunScheduledLogListenerRequestsReport() As Boolean
        ' Relies on HasActiveStation to guard the unchecked FirstOrDefault in the execute method.
        Return HasActiveStation
    End Function
    Private Sub ExecuteRunScheduledLogListenerRequestsReport()

        ReportManagement.RunScheduledLogListenerRequestsReport(Me, ActiveStations.FirstOrDefault.ActiveStationInfo.MyriadLog)

    End Sub

    Public ReadOnly Property RunClockAssignmentReportCommand As DelegateCommand

    Private Function CanRunClockAssignmentReport() As Boolean
        Return HasActiveStation
    End Function
    Private Sub RunClockAssignmentReport()

        ' The async report call is not awaited, so this method returns immediately.
        ReportManagement.RunClockAssignmentReportAsync(Me, My.Application.GetFirstActiveStationId)

    End Sub


    Public ReadOnly Property RunTopSongRuleFailsReportCommand As DelegateCommand

    Private Function CanRunTopSongRuleFailsReport() As Boolean
        Return HasActiveStation
    End Function
    Private Sub RunTopSongRuleFailsReport()

        ' The null-conditional chain passes Nothing as the log when no active station or log is
        ' available.
        ReportManagement.RunTopRuleFailsReport(Me, MyriadItemTypes.Titles, ActiveStations?.FirstOrDefault?.ActiveStationInfo?.MyriadLog)

    End Sub


    Public ReadOnly Property RunTopLinkRuleFailsReportCommand As DelegateCommand

    Private Function CanRunTopLinkRuleFailsReport() As Boolean
        Return HasActiveStation
    End Function
    Private Sub RunTopLinkRuleFailsReport()

        ' Same report as the song rule fails report, run for serial links instead of titles.
        ReportManagement.RunTopRuleFailsReport(Me, MyriadItemTypes.SerialLinks, ActiveStations?.FirstOrDefault?.ActiveStationInfo?.MyriadLog)

    End Sub


    Public ReadOnly Property RunDuplicateMediaReportCommand As DelegateCommand

    Private Sub ExecuteRunDuplicateMediaReport()

        ReportManagement.RunDuplicateMediaReport(Me)

    End Sub


    Public ReadOnly Property RunScheduleSummaryReportCommand As DelegateCommand

#End Region

#End Region


#Region "Help"

    ''' <summary>
    ''' Clears only the smart-info test flag when the toggle is unchecked.
    ''' </summary>
    Private Sub TestSmartInfoButton_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles TestSmartInfoButton.Unchecked
        _SmartInfoTestRunning = False
    End Sub

#End Region


#Region "Ribbon Leak Testing"

    ''' <summary>
    ''' Clears only the ribbon leak test flag when the toggle is unchecked.
    ''' </summary>
    Private Sub TestRibbonLeakButton_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles TestRibbonLeakButton.Unchecked
        _RibbonLeakTestRunning = False
    End Sub


#End Region

#Region "Clock Leak Testing"

    ''' <summary>
    ''' Clears only the clock leak test flag when the toggle is unchecked.
    ''' </summary>
    Private Sub TestClockButton_UnChecked(sender As Object, e As Windows.RoutedEventArgs) Handles TestClockButton.Unchecked
        _ClockLeakTestRunning = False
    End Sub


#End Region


#Region "Station Management"


    Public ReadOnly Property ReloadStationSettingsCommand As DelegateCommand(Of MainWindowActiveStation)

    ''' <summary>
    ''' A Nothing station disables the reload command.
    ''' </summary>
    Private Function CanExecuteReloadStationSettings(item As MainWindowActiveStation) As Boolean
        Return item IsNot Nothing
    End Function


    Public ReadOnly Property EditAutoPlayerScheduleCommand As DelegateCommand(Of MainWindowActiveStation)

    ''' <summary>
    ''' Needs both a station and the schedule-clock edit permission; a missing permission object
    ''' counts as not allowed.
    ''' </summary>
    Private Function CanExecuteEditAutoPlayerSchedule(item As MainWindowActiveStation) As Boolean
        If item Is Nothing Then
            Return False
        End If
        If CurrentUser?.MyriadPermissions?.General?.CanEditScheduleClocks Then
            Return True
        End If
        Return False
    End Function

    Private Sub ExecuteEditAutoPlayerSchedule(station As MainWindowActiveStation)

        ' Falls back to the first active station if execute is reached with Nothing, since the
        ' async edit needs that station's info.
        station = If(station, FirstActiveStation)
        StationManagement _
            .EditAutoPlayerScheduleAsync(Me, station.ActiveStationInfo)

    End Sub


    Public ReadOnly Property EditClockAssignmentsCommand As DelegateCommand(Of MainWindowActiveStation)

    ''' <summary>
    ''' Uses the same rule as the schedule editor: a station is required along with the
    ''' schedule-clock edit permission.
    ''' </summary>
    Private Function CanExecuteEditClockAssignments(item As MainWindowActiveStation) As Boolean
        If item Is Nothing Then
            Return False
        End If
        If CurrentUser?.MyriadPermissions?.General?.CanEditScheduleClocks Then
            Return True
        End If
        Return False
    End Function

    Private Sub ExecuteEditClockAssignments(station As MainWindowActiveStation)

        station = If(station, FirstActiveStation)
        StationManagement _
            .EditClockAssignmentsAsync(Me, station.ActiveStationInfo)

    End Sub


    Public ReadOnly Property EditStationRulesCommand As DelegateCommand(Of MainWindowActiveStation)

    ''' <summary>
    ''' Station rules share the schedule-clock edit permission with the clock editors.
    ''' </summary>
    Private Function CanEditStationRules(item As MainWindowActiveStation) As Boolean
        If item Is Nothing Then
            Return False
        End If

        If CurrentUser?.MyriadPermissions?.General?.CanEditScheduleClocks Then
            Return True
        End If
        Return False
    End Function

    Private Sub EditStationRules(station As MainWindowActiveStation)

        station = If(station, FirstActiveStation)
        StationManagement _
            .ShowStationRulesBrowserAsync(Me, station.ActiveStationInfo)

    End Sub


    Public ReadOnly Property ImportAdvertLogsCommand As DelegateCommand(Of MainWindowActiveStation)

    Private Function CanImportAdvertLogs(station As MainWindowActiveStation) As Boolean
        If station Is Nothing Then
            Return False
        End If
        ' If the user or the permissions object is Nothing, the null-conditional chain stops and
        ' the nullable result counts as False, so the user is denied.
        If CurrentUser?.MyriadPermissions?.Log.CanMassEditLog Then
            Return True
        End If
        Return False
    End Function

    Private Sub ImportAdvertLogs(station As MainWindowActiveStation)

        station = If(station, FirstActiveStation)
        StationManagement _
            .ImportAdvertLogsAsync(Me, station.ActiveStationInfo)

    End Sub


    Public ReadOnly Property ShowSongCategoryDecksCommand As DelegateCommand(Of MainWindowActiveStation)

    Private Function CanShowCategoryDecks(station As MainWindowActiveStation) As Boolean

        ' Passes the station info, which may be Nothing, to StationManagement, and that method
        ' alone decides whether the deck browser can open.
        Dim canExecute As Boolean = StationManagement.CanShowCategoryDecks(station?.ActiveStationInfo)

        Return canExecute

    End Function

    Private Sub ShowSongCategoryDecks(station As MainWindowActiveStation)

        station = If(station, FirstActiveStation)
        ' Opens the deck browser for title categories, using the first active station when none is
        ' passed.
        StationManagement.ShowCategoryDeckBrowser(Me, station?.ActiveStationInfo, MediaItemTypes.Titles)

    End Sub


    Public ReadOnly Property ShowLinkCategoryDecksCommand As DelegateCommand(Of MainWindowActiveStation)

    Private Sub ShowLinkCategoryDecks(station As MainWindowActiveStation)

        station = If(station, FirstActiveStation)
        ' Opens the same deck browser for serial link categories instead of titles.
        StationManagement.ShowCategoryDeckBrowser(Me, station?.ActiveStationInfo, MediaItemTypes.SerialLinks)

    End Sub


    Public ReadOnly Property ShowItemHistoriesCommand As DelegateCommand(Of MainWindowActiveStation)

#End Region

End Class
