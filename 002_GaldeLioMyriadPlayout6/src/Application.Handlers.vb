Imports System.Windows
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI

''' <summary>
''' Members the Application's other parts call: the Unloaded handlers of the windows it opens, the
''' steps its shutdown and the updater run, the login queued after a logout, and its debug level and entries.
''' </summary>
Partial Public Class Application

    Private Sub ScheduleLogWindow_Unloaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler DirectCast(sender, Window).Unloaded, AddressOf ScheduleLogWindow_Unloaded
    End Sub

    ''' <summary>The editor's place is kept in the user's preferences and its view is torn down.</summary>
    Private Sub SegEditWindow_Unloaded(sender As Object, e As RoutedEventArgs)
        Dim window = DirectCast(sender, SegueEditorWindow)
        RemoveHandler window.Unloaded, AddressOf SegEditWindow_Unloaded
        If CurrentUser?.Preferences?.SegEdit IsNot Nothing Then
            CurrentUser.Preferences.SegEdit.LastSegueEditorWindowPosition = New Rect(window.Left, window.Top, window.Width, window.Height)
        End If
        TeardownViewTile(window.SegEditView)
    End Sub

    ''' <summary>The grid window's place is kept for the next one and its view is torn down.</summary>
    Private Sub MediaGridWindowUnloaded(sender As Object, e As RoutedEventArgs)
        Dim window = DirectCast(sender, MediaGridWindow)
        RemoveHandler window.Unloaded, AddressOf MediaGridWindowUnloaded
        MediaGridWindowLastPosition = New Rect(window.Left, window.Top, window.Width, window.Height)
        TeardownViewTile(window.MediaGridView)
    End Sub

    ''' <summary>Runs on its own thread, so the close can be waited for without the UI thread.</summary>
    Private Sub ShutdownDatabase()
        DirectoryDatabase.CloseDatabaseAsync(CmdLineSilent).Wait()
    End Sub

    ''' <summary>The last shutdown step on the UI thread: the layouts and the main window are let go.</summary>
    Private Sub ReleaseUiResources()
        LayoutManager = Nothing
        ClearMainWindow()
    End Sub

    ''' <summary>Before the updater closes the program, every station's log is put on standby.</summary>
    Private Sub SetStandby()
        For Each station In ActiveStations.Values
            CType(station.Qae, QaeBase)?.ChangeModeCommand.Execute(MyriadDatabaseCore6.DbCoreShared.QaeModeEnum.Standby)
        Next
    End Sub

    Private Function LoginAsync() As Task
        Return PromptForLoginAsync(LoginReasonEnum.PostLogout, Nothing, False)
    End Function

    Private Sub DarkThemeWindowHandler(window As Window)
        Common6.UI.BackgroundColourManager.HookWindowForBackground(window)
    End Sub

    ''' <summary>An update found while starting ends the start the way the updater closes the program.</summary>
    Private Async Function DoShortCircuitStartShutdownAsync() As Task
        ExitInProgress = True
        Await ShutdownApplicationAsync()
        Await Dispatcher.InvokeAsync(Sub() Shutdown())
    End Function

    ''' <summary>The main window's docked progress bar, which the program's long tasks fill in (shown at the foot of MainWindow).</summary>
    Public ReadOnly Property LogBrowsePane2 As New DockedProgressBarPane

    ''' <summary>The program's debug level (see ___BRDebug.DebugMode).</summary>
    Private ReadOnly Property DebugMode As DebugMode
        Get
            Return ___BRDebug.DebugMode
        End Get
    End Property

    Private Sub DebugMethod(Optional message As String = "", <Runtime.CompilerServices.CallerMemberName> Optional method As String = "")
        ___BRDebug.EnterMethod2(DebugMode.Trace, message, method)
    End Sub
End Class
