' Main window of the local sync tray application, driving the shared SyncEngine held by
' SyncAppContext.Current through commands and menu handlers. The constructor registers the window
' on the context, and Loaded starts the engine and then runs the minimise-to-tray logic once. When
' minimised with the tray setting on, the window hides and a balloon reports whether sync is
' running; OpenSync brings it back. Closing asks for confirmation, then the tray icon is disposed,
' the engine is shut down and the application ends. Two flags, _isWindowClosing and
' _mouseOverHistory, gate reopening the window and auto-scrolling the activity list.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Automation.Peers
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.MyriadSyncCore6.Ui
Imports Telerik.Windows.Controls

Partial Public Class MainWindow
    Implements INotifyPropertyChanged, IToaster
    'Windows Events Logic
    Private ReadOnly _WindowWatcher As Object = New GaldeLio.Common6.Metrics.WindowWatcher(Me)

#Region "NotifyPropertyChanged"
    'Implement INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged for the given name so that XAML bindings on that name re-read it;
    ''' Loaded uses it to refresh bindings once the context is ready, since the context-backed
    ''' properties raise nothing themselves.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "Startup / Closing"

    ''' <summary>
    ''' Stores this window on the context passed in, while every other member reads
    ''' SyncAppContext.Current instead of this parameter.
    ''' </summary>
    Public Sub New(context As SyncAppContext)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        context.MainWindow = Me

    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ___BRDebug.EnterMethod()
        ' Gives bindings the current thread culture for formatting dates and numbers; otherwise
        ' WPF formats them as en-US.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)


        With SyncAppContext.Current
            'Update the tooltip
            SystemTrayIcon.ToolTipText = String.Format("{0} (Profile: {1})", .ApplicationInfo.ProductName, .SharedSettings.ProfileName)

            'Add listeners to component activity for log display
            AddHandler CType(HistoryListView.Items, INotifyCollectionChanged).CollectionChanged, AddressOf HistoryListView_CollectionChanged

            NotifyPropertyChanged("AppLog")
            NotifyPropertyChanged("SyncEngine")
        End With

        'Startup
        SyncAppContext.Current.SyncEngine.Startup(False)

        ' Runs the state-change logic by hand after the engine has started, so a window that opens
        ' minimised is hidden to the tray and its balloon reflects the real provider status.
        MainWindow_StateChanged(Me, EventArgs.Empty)
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Thin wrapper over the tray icon; the state-change handler uses it for its running and
    ''' stopped notices.
    ''' </summary>
    Public Sub ShowBalloonTip(title As String, message As String, icon As Hardcodet.Wpf.TaskbarNotification.BalloonIcon)

        SystemTrayIcon.ShowBalloonTip(title, message, icon)

    End Sub

    Private Sub HistoryListView_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)

        ' Only additions scroll, and only to the first new item when several arrive at once;
        ' scrolling is skipped while the pointer is over the list so the view stays where the user
        ' is reading.
        If e.Action = NotifyCollectionChangedAction.Add AndAlso Me._mouseOverHistory = False Then
            HistoryListView.ScrollIntoView(e.NewItems(0))
        End If
    End Sub
#End Region

#Region "Commands"

#Region "ApplicationSettings Command - ApplicationSettingsVisibility"
    ''' <summary>
    ''' Built without a CanExecute delegate, so the command is always enabled.
    ''' </summary>
    Public ReadOnly Property ApplicationSettingsCommand As New Prism.Commands.DelegateCommand(AddressOf ShowApplicationSettings)
    ''' <summary>
    ''' Application settings are always visible
    ''' </summary>
    Public ReadOnly Property ApplicationSettingsVisibility As Visibility
        Get
            Return Visibility.Visible
        End Get
    End Property

    ''' <summary>
    ''' Open Application Settings
    ''' </summary>
    Private Sub ShowApplicationSettings()

        ' The dialog edits both the shared settings and the engine's own settings objects.
        Dim settingsWindow As New ApplicationSettingsWindow(SyncAppContext.Current.SharedSettings, SyncAppContext.Current.SyncEngine.Settings)
        settingsWindow.Owner = Me
        ' ShowDialog returns a nullable Boolean, so the restart notice appears only when the
        ' dialog result was explicitly True, not on cancel or close.
        If settingsWindow.ShowDialog = True Then
            MessageBox.Show(Localisation.My.Resources.GeneralResources.YouMayNeedToRestartThisApplicationText, ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End If

    End Sub

#End Region

#Region "EditMediaBackup Command - EditMediaBackupCanExec"

    Public ReadOnly Property EditMediaBackupCommand As New Prism.Commands.DelegateCommand(AddressOf ExecuteEditMediaSync, AddressOf CanExecuteEditMediaSync)

    ''' <summary>
    ''' Always True, so the bound control is never disabled.
    ''' </summary>
    Private Function CanExecuteEditMediaSync() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Stops the engine, lets the user edit a freshly loaded copy of the profile settings, applies
    ''' and saves them on OK, and restarts sync only if it was running before.
    ''' </summary>
    Private Async Sub ExecuteEditMediaSync()
        ___BRDebug.EnterMethod2(DebugMode.Verbose, "", "ExecuteEditMediaSync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadPlayoutLocalSync6\MainWindow.xaml.vb", 180)
        Dim engine = SyncAppContext.Current.SyncEngine
        Dim newsettings As LocalSyncSettings
        Dim pauseSync As Boolean

        'Might take some time to shutdown, gives the user an opportunity to see that
        pauseSync = (engine.SyncProvider.Status = SyncProviderStatusEnum.Running)
        Await engine.ShutdownAsync()

        newsettings = New LocalSyncSettings
        ' Settings are reloaded from the stored profile rather than copied from the engine, so
        ' edits stay off the live settings until OK is pressed.
        Await newsettings.LoadProfileAsync(SyncAppContext.Current.SharedSettings.ProfileName, True, False)

        ' Kept so a provider type change in the dialog can be detected; only LocalCache creates a
        ' new provider, and any other type keeps the current one.
        Dim originalProvider = engine.SyncProvider.ProviderType

        Dim settingsWindow As New LocalSyncSettingsWindow
        settingsWindow.Settings = newsettings
        settingsWindow.Owner = Me
        If settingsWindow.ShowDialog = True Then
            If settingsWindow.SyncProviderType <> originalProvider Then
                Select Case settingsWindow.SyncProviderType
                    Case SyncProvidersEnum.LocalCache
                        engine.SyncProvider = New LocalCacheProvider(SyncAppContext.Current)
                End Select
            End If

            'Transfer settings
            newsettings.SyncProvider = engine.SyncProvider
            ' The provider, new or existing, takes the dialog's provider settings before the
            ' engine takes the new settings object.
            newsettings.SyncProvider.Settings = settingsWindow.ProviderSettings
            engine.Settings = newsettings

            ' VB And does not short-circuit, so the profile is saved even when sync was not
            ' running; a failed save stops the restart.
            pauseSync = pauseSync And Await newsettings.SaveProfileAsync
        End If
        ' When the dialog is cancelled pauseSync is unchanged, so sync is restarted if it was
        ' running before.
        If pauseSync Then
            'Restore sync
            SyncAppContext.Current.SyncEngine.Startup(True)
        End If
        ___BRDebug.ExitMethod2(DebugMode.Verbose, "", "ExecuteEditMediaSync", "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadPlayoutLocalSync6\MainWindow.xaml.vb", 219)
    End Sub

#End Region

#Region "Exit Command - ExitCommand"
    ''' <summary>
    ''' Close goes through the Closing handler, so this command is subject to the same confirmation
    ''' prompt.
    ''' </summary>
    Public ReadOnly Property ExitCommand As New Prism.Commands.DelegateCommand(AddressOf ExitApplication)

    Private Sub ExitApplication()
        Me.Close()
    End Sub

#End Region

#Region "Sync Command - OpenSyncCommand"
    Public ReadOnly Property OpenSyncCommand As New Prism.Commands.DelegateCommand(AddressOf OpenSync)

    Private Sub OpenSync()
        ' Blocks reopening while the close prompt is up or shutdown is under way.
        If Not _isWindowClosing Then
            Me.Show()
            Me.ShowInTaskbar = True

            ' Resetting to Normal matters because a Minimized state is what hid the window to the
            ' tray.
            Me.WindowState = WindowState.Normal
            Me.Activate()
        End If
    End Sub

#End Region

    Private Shadows _isWindowClosing As Boolean
    ''' <summary>
    ''' The flag is set before the prompt and cleared only when the user answers No, so it stays set
    ''' for the rest of the shutdown.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        _isWindowClosing = True
        ' No is the default answer, so pressing Enter keeps the application running.
        Dim mbResult As MessageBoxResult = MessageBox.Show(String.Format(MyriadSyncCore6.My.Resources.SyncResources.AreYouSureYouWantToCloseAppNoSyncWillOccurPromptText,
                               SyncAppContext.Current.ApplicationInfo.ProductName,
                               Environment.NewLine), ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)

        If mbResult = Windows.MessageBoxResult.No Then
            e.Cancel = True
            _isWindowClosing = False
        End If
    End Sub

    ''' <summary>
    ''' The window is closed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Async Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        ' Disposed first so the icon does not linger in the notification area after exit.
        SystemTrayIcon?.Dispose() 'Dispose of the system tray icon

        ' The engine is awaited to a full stop before Application.Shutdown ends the process; being
        ' Async Sub, the handler returns to WPF at this Await.
        Await SyncEngine.ShutdownAsync

        Application.Current.Shutdown()
    End Sub
#End Region

#Region "Media Wall Browser"

    Private Sub MediaWallBrowserMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles MediaWallBrowserMenuItem.Click

        ' Opens the shared media browser at the last synced media id, or 0 when the engine or
        ' provider is Nothing.
        DbCoreUIShared.ShowSharedMediaBrowser(SyncAppContext.Current.SyncEngine.MyriadDatabase,
                               0,
                               Nothing,
                               Me,
                               If(SyncAppContext.Current.SyncEngine?.SyncProvider?.LastSyncedMediaId, 0),
                               MyriadCore6.MediaContentTypesEnum.Audio)

    End Sub

#End Region

#Region "Sync Commands"

#Region "StartAllSync"

    Private Sub StartAllSyncMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles StartAllSyncMenuItem.Click
        ' Same startup call and flag as in Loaded.
        SyncAppContext.Current.SyncEngine.Startup(False)
    End Sub

#End Region

#Region "StopAllImporters"
    Private Async Sub StopAllImportersMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles StopAllSyncMenuItem.Click
        ' Stops the whole engine, not individual importers.
        Await SyncAppContext.Current.SyncEngine.ShutdownAsync
    End Sub

#End Region


#End Region

#Region "Backout to System Tray"

    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        ' Without the tray setting the window simply minimises to the taskbar.
        If WindowState = WindowState.Minimized AndAlso SyncAppContext.Current.SyncEngine.Settings.MinimiseToSystemTray Then

            Me.Hide()
            ' A missing provider counts as stopped and gets the warning balloon; otherwise the
            ' info balloon names the provider type.
            If SyncAppContext.Current.SyncEngine.SyncProvider Is Nothing OrElse SyncAppContext.Current.SyncEngine.SyncProvider.Status <> SyncProviderStatusEnum.Running Then
                ShowBalloonTip(String.Format(Localisation.My.Resources.GeneralResources.ValueIsStoppedText, SyncAppContext.Current.ApplicationInfo.ProductName), MyriadSyncCore6.My.Resources.SyncResources.NoMediaWillBeSyncedText, Hardcodet.Wpf.TaskbarNotification.BalloonIcon.Warning)
            Else
                ShowBalloonTip(My.Application.Info.ProductName, String.Format(MyriadSyncCore6.My.Resources.SyncResources.ValueSyncIsRunningInTheBackgroundText, Me.SyncEngine.SyncProvider.ProviderType), Hardcodet.Wpf.TaskbarNotification.BalloonIcon.Info)
            End If


        End If
    End Sub

    Public ReadOnly Property WindowIcon As ImageSource
        Get
            ' TryFindResource returns Nothing for a missing key, so the icon is Nothing instead of
            ' an exception.
            Return CType(TryFindResource("MyriadLocalSyncIcon"), ImageSource)
        End Get
    End Property
    Public ReadOnly Property WindowWhiteIcon As ImageSource
        Get
            Return CType(TryFindResource("MyriadLocalSyncWhiteIcon"), ImageSource)
        End Get
    End Property
    Public ReadOnly Property WindowTitle As String
        Get
            ' Title combines the profile name with the machine name in upper case.
            Return String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MyriadPlayoutLocalSyncWindowTitleText, SyncAppContext.Current.SharedSettings.ProfileName, My.Computer.Name.ToUpper)
        End Get
    End Property
    Public ReadOnly Property AppDescription As String
        Get
            Return MyriadDatabaseCore6.My.Resources.BackupResources.OpenMyriadPlayoutLocalSyncText
        End Get
    End Property

#End Region

#Region "Sync and Settings And Logging User Control"

    Public ReadOnly Property SharedSettings As SharedSettings
        Get
            ' Pass-through to the context for XAML binding; no change notice is raised when the
            ' context value changes.
            Return SyncAppContext.Current.SharedSettings
        End Get
    End Property
    Public ReadOnly Property SyncEngine As SyncEngine
        Get
            Return SyncAppContext.Current.SyncEngine
        End Get
    End Property

#End Region

#Region "Menu"
    Private Sub FileExitMenu_Click(sender As Object, e As RoutedEventArgs) Handles FileExitMenu.Click
        Me.Close()
    End Sub


    Private Sub SyncReportMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles SyncReportMenuItem.Click

        ' Modal report over the engine's sync database and current provider.
        Dim syncReportWindow As New SyncReportWindow(SyncEngine.SyncDatabase, SyncEngine.SyncProvider)
        syncReportWindow.Owner = Me
        syncReportWindow.ShowDialog()
    End Sub
#End Region

#Region "Activity Logging - HistoryListView"

    ''' <summary>
    ''' Set and cleared by the mouse enter and leave handlers below; read by the collection-changed
    ''' handler.
    ''' </summary>
    Private Shadows _mouseOverHistory As Boolean

    Private Sub HistoryListView_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles HistoryListView.MouseEnter
        _mouseOverHistory = True
    End Sub

    Private Sub HistoryListView_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles HistoryListView.MouseLeave
        _mouseOverHistory = False
    End Sub
#End Region

#Region "IToaster Interface Members"

    ''' <summary>
    ''' Hides the toast if it is currently shown.
    ''' </summary>
    ''' <remarks>
    ''' If no toast is shown, nothing is done.
    ''' </remarks>
    Public Sub HideToast() Implements IToaster.HideToast

        SystemTrayIcon.HideBalloonTip()

    End Sub

    ''' <summary>
    ''' Shows the toast.
    ''' </summary>
    ''' <param name="title">The title to display.</param>
    ''' <param name="text">The text to display.</param>
    ''' <param name="icon">The icon to display.</param>
    ''' <remarks>
    ''' Hides the current toast if one is shown and shows the new toast.
    ''' </remarks>
    Public Sub ShowToast(title As String, text As String, icon As ToastIconTypeEnum) Implements IToaster.ShowToast
        ' Hiding and resetting the close timer first gives the new toast the full display time
        ' instead of the old toast's remainder.
        SystemTrayIcon.HideBalloonTip()
        SystemTrayIcon.ResetBalloonCloseTimer()
        SystemTrayIcon.ShowBalloonTip(title, text, icon)
    End Sub

#End Region

#Region "Version History"
    Private Sub AboutMenu_Click(sender As Object, e As RoutedEventArgs) Handles AboutMenu.Click
        ' Passes this window as the command parameter.
        AboutBox.DisplayCommand.Execute(Me)
    End Sub
#End Region

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        ' The base call comes first so the window handle exists before the dark-theme background
        ' hook is attached.
        MyBase.OnSourceInitialized(e)
        'Sorts the dark mode theme for the Telerik validation buttons
        If Common6.UI.TelerikMethods.Current.IsDarkTheme Then
            Common6.UI.BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

    ''' <summary>
    ''' Always False for this window.
    ''' </summary>
    Public ReadOnly Property HasVersionHistory As Boolean
        Get
            Return False
        End Get
    End Property


End Class
