' Tracks the main window's open and logged-out stations, reacts to user login and logout, and
' hosts report menu handlers, support-expiry dismissal and accessors for application-wide
' services. Login sets CurrentUser, which re-evaluates user-dependent commands. It then hands
' station setup to LayoutManager, checks the Media table to decide whether the demo pack bar
' shows, and refreshes further commands and key bindings. On logout, ProcessUserLoggingOut runs
' first to store window state, and ProcessUserLoggedOut then copies every active station into
' LoggedOutActiveStations. ProcessStationClosed removes a station by id from both lists, and the
' next login empties the logged-out list.
#Region " Imports "

Imports GaldeLio.Common6
Imports GaldeLio.Common6.Operations
Imports GaldeLio.Common6.UI.Messageboxes
Imports GaldeLio.Common6.UI.ViewModels
Imports GaldeLio.Common6.UI.Windows
Imports GaldeLio.Directory6
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI.Windows
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6.Commands
Imports GaldeLio.MyriadPlayout6.Connections
Imports GaldeLio.Publishing6
Imports GaldeLio.Publishing6.UI.ViewModels
Imports GaldeLio.Publishing6.UI.Windows

Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6.UI.Enums
Imports GaldeLio.MyriadPlayoutCore6.UI.Events
Imports GaldeLio.MyriadMediaEditorCore6.UI.Controls
Imports GaldeLio.MyriadMediaEditorCore6.UI.Windows

Imports GongSolutions.Wpf.DragDrop

Imports NAudio.CoreAudioApi

Imports Prism.Commands

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Threading

Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.Utilities
Imports GaldeLio.MyriadPlayoutCore6.UI

#End Region

#Region " MainWindow "

''' <summary>The main application's window handling UI stuff (i.e.: the gui window code-behind)</summary>
Partial Class MainWindow
    Inherits Window
    Implements INotifyPropertyChanged, IMainWindow, IDropTarget

#Region " Shared Variables "

#End Region

#Region " Properties - Implementation of IMainWindowBasic "

    ''' <summary>
    ''' Only key bindings are touched here; no station leaves either list in this method, as
    ''' ProcessStationClosed does that by id.
    ''' </summary>
    Public Sub ProcessStationClosing(closingStation As ActiveStationInfo) Implements IMainWindow.ProcessStationClosing
        ' Qae key bindings are disabled only when the closing station is the only remaining
        ' entry of ActiveStations, compared by reference. With no active stations LastOrDefault
        ' gives Nothing, so only a Nothing argument matches.
        If ActiveStations.Count <= 1 AndAlso closingStation Is ActiveStations.LastOrDefault?.ActiveStationInfo Then DesktopAppShared.DisableQaeKeyBindings()
    End Sub

    ''' <summary>
    ''' List changes go through DispatchService.Invoke because both collections are
    ''' ObservableCollections exposed as properties. The title refresh is started afterwards,
    ''' outside the invoked block, so it sees the station already removed.
    ''' </summary>
    Public Sub ProcessStationClosed(stationId As Integer) Implements IMainWindow.ProcessStationClosed
        DispatchService.Invoke(Sub()
                                   ' The null-conditional lets this run when the logged-out list
                                   ' is Nothing. FirstOrDefault matches only the first entry with
                                   ' this StationId, so a second entry with the same id would
                                   ' stay.
                                   Dim closedStation = LoggedOutActiveStations?.FirstOrDefault(Function(s) s.StationId = stationId)
                                   If closedStation IsNot Nothing Then
                                       LoggedOutActiveStations.Remove(closedStation)
                                   End If
                                   ' When no active station has this id, FirstOrDefault gives
                                   ' Nothing. Remove then finds no match unless the list holds a
                                   ' Nothing entry, and the collection is unchanged.
                                   ActiveStations.Remove(ActiveStations.FirstOrDefault(Function(s) s.StationId = stationId))
                               End Sub)
        ' The async title update is called without awaiting, so this method returns before the
        ' title changes.
        DesktopAppShared.UpdateWindowTitleAsync(Me)

    End Sub


    Public ReadOnly Property ActiveStations As ObservableCollection(Of MainWindowActiveStation)
        Get
            Return _ActiveStations
        End Get
    End Property

    Public ReadOnly Property LoggedOutActiveStations As ObservableCollection(Of MainWindowActiveStation)
        Get
            Return _LoggedOutActiveStations
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no station is open.
    ''' </summary>
    Public ReadOnly Property FirstActiveStation As MainWindowActiveStation
        Get
            Return ActiveStations.FirstOrDefault
        End Get
    End Property

    Public ReadOnly Property HasActiveStation As Boolean
        Get
            Return ActiveStations.Count > 0
        End Get
    End Property

    Public ReadOnly Property CloseStationCommand As DelegateCommand(Of ActiveStationInfo)
        Get
            Return _CloseStationCommand
        End Get
    End Property

    ''' <summary>
    ''' Any non-Nothing station can be closed; no other state is checked.
    ''' </summary>
    Private Function CanExecuteCloseStation(activeStation As ActiveStationInfo) As Boolean
        Return activeStation IsNot Nothing
    End Function

    Public ReadOnly Property DirectoryDatabase As DirectoryDatabase Implements IMainWindow.DirectoryDatabase
        Get
            Return My.Application.DirectoryDatabase
        End Get
    End Property

    Public Property CurrentUser As MyriadUser Implements IMainWindow.CurrentUser
        Get
            Return _CurrentUser
        End Get
        Private Set(value As MyriadUser)
            ' While _CurrentUser is Nothing, every assignment counts as a change, including
            ' Nothing again, so the notification and command refreshes still fire. Otherwise the
            ' user's Equals decides.
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
                ' These commands' CanExecute results depend on the user, e.g. CanManageMyAccount,
                ' so WPF must be told to query them again after the user changes.
                ManageMyAccountCommand.RaiseCanExecuteChanged()
                DisplayLicensingCommand.RaiseCanExecuteChanged()
                OpenImportWizardCommand.RaiseCanExecuteChanged()
                DisplayMediaFutureMovesCommand.RaiseCanExecuteChanged()
                BrowseRemoteMediaCommand.RaiseCanExecuteChanged()
                ReplicateCommand.RaiseCanExecuteChanged()

            End If
        End Set
    End Property

    Public ReadOnly Property DisplayPreferencesCommand As DelegateCommand
        Get
            Return _DisplayPreferencesCommand
        End Get
    End Property

    ''' <summary>
    ''' The dialog is modal and owned by this window, so it stays centred over it and blocks input
    ''' here until closed.
    ''' </summary>
    Private Sub DisplayPreferences()
        Dim preferences As New CurrentUserPreferencesWindow(My.Application.MyriadDatabase, CurrentUser, True) With {.Owner = Me}
        preferences.ShowDialog()
    End Sub

    Public ReadOnly Property ManageMyAccountCommand As DelegateCommand
        Get
            Return _ManageMyAccountCommand
        End Get
    End Property

    ''' <summary>
    ''' False with no user or with a system account, so ManageMyAccountCommand is disabled in both
    ''' cases.
    ''' </summary>
    Private Function CanManageMyAccount() As Boolean
        If _CurrentUser Is Nothing Then Return False
        If _CurrentUser.IsSystemAccount Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Order matters: CurrentUser is set first so the command refreshes in its setter see the new
    ''' user. Stations are then set up through LayoutManager, which must happen before the Qae check
    ''' further down, since that check reads ActiveStations.
    ''' </summary>
    Private Sub ProcessUserLogin(newUser As MyriadUser) Implements IMainWindowBasic.ProcessUserLogin

        CurrentUser = newUser

        If _CurrentUser IsNot Nothing Then
            ' The window is always maximised on login; only ShowLargeTabHeaders is taken from the
            ' user's layout preferences.
            With _CurrentUser.Preferences.Layout
                WindowState = WindowState.Maximized
                ShowLargeTabHeaders = .ShowLargeTabHeaders
            End With
        End If

        ' ensure any new stations attached to this user/directory group are initialised - populate active stations list
        ' note: used for production systems
        LayoutManager.ProcessUserLogin(newUser)

        ' update main window's title
        DesktopAppShared.UpdateWindowTitleAsync(Me)

        ' determine controlled playout features
        ' note: used for demo of packs
        If Not My.Settings.NeverShowDownloadBar AndAlso My.Application.MyriadDatabase IsNot Nothing Then

            ' If opening the connection fails, the outer Catch swallows the error and
            ' IsDemoPackBarVisible keeps whatever value it had before.
            Try

                Using conn = My.Application.MyriadDatabase.GetNewDbConnection(False)

                    Try

                        ' TOP 1 with ascending ORDER BY returns the smallest MediaId. An empty
                        ' table makes ExecuteScalar return Nothing, so the bar shows. With ids 5
                        ' and 9 the result is 5 and the bar is hidden; a smallest id of 0 also
                        ' shows it.
                        Using comm = New SqlClient.SqlCommand("SELECT Top 1 ([MediaId]) FROM [Media] ORDER BY [MediaId]", conn)

                            Dim id = comm.ExecuteScalar
                            ' The id = 0 test compares an Object with an Integer, which relies on
                            ' late-bound comparison of the scalar value.
                            If id Is Nothing OrElse id = 0 Then
                                IsDemoPackBarVisible = True
                            Else
                                IsDemoPackBarVisible = False
                            End If

                        End Using

                    Catch ex As Exception

                        ' A failing query, as opposed to a failing connection, hides the bar.
                        IsDemoPackBarVisible = False

                    End Try

                End Using

            Catch ex As Exception

            End Try

        Else

            ' The bar is hidden when the user setting forbids it or when no Myriad database is
            ' available.
            IsDemoPackBarVisible = False

        End If

        ' evaluate if to enable/disable menus requiring write access to the database
        PlayoutSettingsCommand.RaiseCanExecuteChanged()
        MediaEngineSettingsCommand.RaiseCanExecuteChanged()
        EditAutoPlayerScheduleCommand.RaiseCanExecuteChanged()
        EditClockAssignmentsCommand.RaiseCanExecuteChanged()
        EditStationRulesCommand.RaiseCanExecuteChanged()
        EditStationStationSettingsCommand.RaiseCanExecuteChanged()
        EditDatabaseAttributesCommand.RaiseCanExecuteChanged()
        ReloadStationSettingsCommand.RaiseCanExecuteChanged()
        ' ReplicateCommand and BrowseRemoteMediaCommand were already refreshed by the CurrentUser
        ' setter. They are raised again here, after LayoutManager has processed the login.
        ReplicateCommand.RaiseCanExecuteChanged()
        BrowseRemoteMediaCommand.RaiseCanExecuteChanged()

        ' delegate command for a station
        SetStationNowPlayingCommand.RaiseCanExecuteChanged()
        ' These station commands are refreshed together with SetStationNowPlayingCommand once the
        ' login work above is complete.
        ShowSongCategoryDecksCommand.RaiseCanExecuteChanged()
        ShowLinkCategoryDecksCommand.RaiseCanExecuteChanged()
        DisplayAdvertManagementCommand.RaiseCanExecuteChanged()
        ShowItemHistoriesCommand.RaiseCanExecuteChanged()
        ImportAdvertLogsCommand.RaiseCanExecuteChanged()

        ' configure application level keyboard hotkeys such as help
        DesktopAppShared.AddKeyBindings(Me)

        ' enabled qae if we have open stations
        If ActiveStations.Count > 0 Then
            ' Qae bindings are enabled after the application key bindings, and only when at
            ' least one station is open. ProcessStationClosing turns them off again when the
            ' only remaining entry in the list closes.
            DesktopAppShared.EnableQaeKeyBindings()
        End If

        ' dispose of logged out active stations
        DispatchService.Invoke(Sub() LoggedOutActiveStations.Clear())

    End Sub

    ''' <summary>
    ''' Runs while the user is still current, so LayoutManager can store window state against that
    ''' user before ProcessUserLoggedOut clears CurrentUser.
    ''' </summary>
    Sub ProcessUserLoggingOut(loggingOutUser As MyriadUser) Implements IMainWindowBasic.ProcessUserLoggingOut

        ' store the state of any windows associated with this user
        LayoutManager.ProcessUserLoggingOut(loggingOutUser)

        ' The demo pack bar is hidden at logout whatever the login check decided; the next login
        ' evaluates it again.
        IsDemoPackBarVisible = False

    End Sub

    ''' <summary>
    ''' Order: child windows close first, then the user is cleared, the title refreshed and key
    ''' bindings removed. Qae bindings are disabled whether or not any station is open.
    ''' </summary>
    Sub ProcessUserLoggedOut() Implements IMainWindowBasic.ProcessUserLoggedOut

        ' close all open child windows associated with the active user
        LayoutManager.ProcessUserLoggedOut()

        ' set current user to nothing
        CurrentUser = Nothing

        ' update main window title
        DesktopAppShared.UpdateWindowTitleAsync(Me)

        ' configure application level keyboard hotkeys such as help
        DesktopAppShared.RemoveKeyBindings(Me)

        ' Unlike ProcessStationClosing, this disables Qae bindings without checking how many
        ' stations are open.
        DesktopAppShared.DisableQaeKeyBindings()

        'close all my logged out stations
        DispatchService.Invoke(Sub()
                                   ' The logged-out list is rebuilt as a copy of the active list,
                                   ' while ActiveStations itself is left intact. Each station then
                                   ' sits in both lists until ProcessStationClosed removes it by
                                   ' id or the next login clears the logged-out list.
                                   LoggedOutActiveStations.Clear()
                                   If ActiveStations.Count > 0 Then
                                       LoggedOutActiveStations.AddRange(ActiveStations)
                                   End If
                               End Sub)

    End Sub

#Region " Menus > Reports "

#Region " Sub System Database "

    ''' <summary>
    ''' Each report handler below runs its report inside Try and shows any failure through
    ''' ReportError with its own resource text, so no exception leaves the click handler.
    ''' </summary>
    Private Sub SystemDatabaseStatsMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles SystemDatabaseStatsMenuItem.Click
        Try
            Reports.Database.RunDatabaseFileStatsReport(Me, MyriadDatabase, False)
            Exit Sub
        Catch ex As Exception
            ReportError(PlayoutStringResources.DisplayingDatabaseStatisticsReportErrorText, ex, False)
        End Try
    End Sub

    Private Sub SoftwareLocationInfoMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles SoftwareLocationInfoMenuItem.Click
        Try
            Reports.Database.RunSoftwareVersionSummaryReport(Me, MyriadDatabase, False)
            Exit Sub
        Catch ex As Exception
            ReportError(PlayoutStringResources.DisplayingSoftwareLocationReportErrorText, ex, False)
        End Try
    End Sub

    Private Sub SystemDatabaseFilesInfoMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles SystemDatabaseFilesInfoMenuItem.Click
        Try
            ' This report takes the SQL connection settings from SharedSettings rather than the
            ' MyriadDatabase instance the other reports use.
            Reports.Database.RunDatabaseFilesInformationReport(Me, SharedSettings.FileLocations.SqlConnectionSettings, False)
            Exit Sub
        Catch ex As Exception
            ReportError(PlayoutStringResources.DisplayingDatabaseFileInformationReportErrorText, ex, False)
        End Try
    End Sub

#End Region

#Region " Sub Station "

    Private Sub StationInformationReportMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles StationInformationReportMenuItem.Click
        Try
            Reports.Station.RunStationInformationReport(Me, MyriadDatabase, False)
            Exit Sub
        Catch ex As Exception
            ReportError(PlayoutStringResources.DisplayingDatabaseStationInformationReportErrorText, ex, False)
        End Try
    End Sub

#End Region

#Region " Sub User "

    Private Sub UserSummaryMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles UserSummaryMenuItem.Click
        ' Unlike the handlers above, this one has no local error handling around the report call.
        ReportManagement.RunUserSummaryReport(Me)
    End Sub

#End Region

#End Region

#Region " Application Properties "

    ReadOnly Property MediaEngine As MediaEngine
        Get
            Return My.Application.MediaEngine
        End Get
    End Property

    ''' <summary>
    ''' Gives Nothing when the application has no MediaEngine, thanks to the null-conditional.
    ''' </summary>
    ReadOnly Property MediaPlayers As MediaPlayers
        Get
            Return My.Application.MediaEngine?.MediaPlayers
        End Get
    End Property

    ReadOnly Property AllowedFeatures As Application.AllowedFeaturesClass
        Get
            Return My.Application.AllowedFeatures
        End Get
    End Property

    ReadOnly Property PlayoutSettings As PlayoutSettings
        Get
            Return My.Application.PlayoutSettings
        End Get
    End Property

    ReadOnly Property SharedSettings As SharedSettings
        Get
            Return My.Application.SharedSettings
        End Get
    End Property

    ReadOnly Property CommandProcessor As Processor
        Get
            Return My.Application.CommandProcessor
        End Get
    End Property

#Region " Debug Options "

    ''' <summary>
    ''' Always False: both the Try path and the Catch path return False.
    ''' </summary>
    Public ReadOnly Property ShowTests As Boolean
        Get
            Try
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Always False.
    ''' </summary>
    Public ReadOnly Property AppPreviewMode As Boolean
        Get
            Return False
        End Get
    End Property

#End Region

#End Region

    ''' <summary>
    ''' The null-conditional makes this Nothing when My.Application is Nothing.
    ''' </summary>
    ReadOnly Property LicenseManager As Licensing6.LicenseManager
        Get
            Return My.Application?.LicenseManager
        End Get
    End Property

#Region " Message Boxes - Support Expiration "

    ''' <summary>
    ''' The confirmation defaults to No. If the user agrees but LicenseManager is Nothing, nothing
    ''' is stored. Date.UtcNow.Date truncates to UTC midnight, so at 15:00 UTC on day 1 the
    ''' suppression lasts until midnight at the start of day 3, 33 hours later.
    ''' </summary>
    Private Sub DismissSupportWarning2DaysMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles DismissSupportWarning2DaysMenuItem.Click
        If MessageBox.Show(PlayoutStringResources.AreYouSureWantToDismissThisSupportExpiryNotificationFor2DaysQuestionText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question,
                           MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
        If LicenseManager Is Nothing Then Exit Sub
        ' The value goes into PlayoutSettings first and is then copied to LicenseManager, so both
        ' hold the same instant.
        PlayoutSettings.SuppressSupportExpiredWarningUntilUtc = Date.UtcNow.Date.AddHours(48)
        LicenseManager.SuppressSupportExpiredWarningUntilUtc = PlayoutSettings.SuppressSupportExpiredWarningUntilUtc
    End Sub

    ''' <summary>
    ''' Same flow as the 2-day option, counted as 7 days from today's UTC midnight rather than from
    ''' now.
    ''' </summary>
    Private Sub DismissSupportWarning7DaysMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles DismissSupportWarning7DaysMenuItem.Click
        If MessageBox.Show(PlayoutStringResources.AreYouSureWantToDismissThisSupportExpiryNotificationFor7DaysQuestionText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question,
                           MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
        If LicenseManager Is Nothing Then Exit Sub
        PlayoutSettings.SuppressSupportExpiredWarningUntilUtc = Date.UtcNow.Date.AddDays(7)
        LicenseManager.SuppressSupportExpiredWarningUntilUtc = PlayoutSettings.SuppressSupportExpiredWarningUntilUtc
    End Sub

    ''' <summary>
    ''' Same flow, counted as 14 days from today's UTC midnight.
    ''' </summary>
    Private Sub DismissSupportWarning14DaysMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles DismissSupportWarning14DaysMenuItem.Click
        If MessageBox.Show(PlayoutStringResources.AreYouSureWantToDismissThisSupportExpiryNotificationFor14DaysQuestionText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question,
                           MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
        If LicenseManager Is Nothing Then Exit Sub
        PlayoutSettings.SuppressSupportExpiredWarningUntilUtc = Date.UtcNow.Date.AddDays(14)
        LicenseManager.SuppressSupportExpiredWarningUntilUtc = PlayoutSettings.SuppressSupportExpiredWarningUntilUtc
    End Sub

    ''' <summary>
    ''' Here LicenseManager is checked before any dialog is shown, unlike the timed options. Cancel
    ''' exits. Yes opens the contact page, ignores any launch error and suppresses nothing. No asks
    ''' a second question that defaults to No, and only a Yes there suppresses the warning for 50
    ''' years.
    ''' </summary>
    Private Sub DismissSupportWarningMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles DismissSupportWarningMenuItem.Click
        If LicenseManager Is Nothing Then Exit Sub
        Select Case MessageBox.Show(PlayoutStringResources.ImportantYourSupportContractExpiredMayBeChargedAnAdHocSupportChargeDiscussRenewingYourSupportContractQuestionText,
                                    GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes)
            Case MessageBoxResult.Cancel
                Exit Sub
            Case MessageBoxResult.Yes
                Try
                    Process.Start("https://www.vendor.example/contact")
                Catch ex As Exception

                End Try
                Exit Sub
            Case MessageBoxResult.No
                If MessageBox.Show(PlayoutStringResources.DismissSupportExpiryNotificationIndefinitelyText, GetApplicationTitle,
                                   MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
        End Select
        PlayoutSettings.SuppressSupportExpiredWarningUntilUtc = Date.UtcNow.Date.AddYears(50)
        LicenseManager.SuppressSupportExpiredWarningUntilUtc = PlayoutSettings.SuppressSupportExpiredWarningUntilUtc
    End Sub

#End Region

    Public Property SharedWebServiceHost As WebServiceHost
        Get
            ' Lazily fetched from My.Application on each read while the field is Nothing. The
            ' field is assigned directly, so this first load raises no property change
            ' notification.
            If _SharedWebServiceHost Is Nothing Then _SharedWebServiceHost = My.Application.SharedWebServiceHost
            Return _SharedWebServiceHost
        End Get
        Set(value As WebServiceHost)
            ' As with CurrentUser, while the field is Nothing any assignment notifies, even
            ' assigning Nothing.
            If _SharedWebServiceHost Is Nothing OrElse Not _SharedWebServiceHost.Equals(value) Then
                _SharedWebServiceHost = value
                NotifyPropertyChanged("SharedWebServiceHost")
            End If
        End Set
    End Property

    Public Property HardwareManager As HardwareManager
        Get
            ' Unlike SharedWebServiceHost, the lazy load goes through the property setter, so the
            ' first read also raises a HardwareManager change notification.
            If _HardwareManager Is Nothing Then HardwareManager = My.Application.HardwareManager
            Return _HardwareManager
        End Get
        Set(value As HardwareManager)
            ' While _HardwareManager is Nothing, every assignment counts as a change; otherwise
            ' the manager's Equals decides.
            If _HardwareManager Is Nothing OrElse Not _HardwareManager.Equals(value) Then
                _HardwareManager = value
                NotifyPropertyChanged("HardwareManager")
            End If
        End Set
    End Property

#End Region

End Class

#End Region
