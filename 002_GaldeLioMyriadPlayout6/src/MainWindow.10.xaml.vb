' Runs manual stress loops from test toggle buttons on the main window. Each loop repeats logging
' out and in, switching layouts, scrolling a media grid, adding and removing a media grid view, or
' opening and closing the clock editor. Every handler sets its own running field and checks its
' button, then loops while that field stays True. Task.Delay calls between steps give the UI
' thread time to handle pending work. When the loop ends, a message box reports how many cycles
' were completed, and for login the change in process memory and thread count.
Imports System.Diagnostics
Imports System.Net.Http
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI.Schedule
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayout6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Publishing6
Imports GongSolutions.Wpf.DragDrop
Imports Telerik.Windows.Controls.RibbonView
Imports Clipboard = System.Windows.Clipboard
Imports DragDropEffects = System.Windows.DragDropEffects
Imports DragEventArgs = System.Windows.DragEventArgs
Imports IDataObject = System.Windows.IDataObject
Imports MessageBox = System.Windows.MessageBox
Imports Screen = System.Windows.Forms.Screen
Imports StationClock = GaldeLio.MyriadDatabaseCore6.Schedule.Clock
Imports UserControl = System.Windows.Controls.UserControl
Imports Window = System.Windows.Window

Partial Class MainWindow
    Inherits Window

#Region "Menu Test Handlers"

    ''' <summary>
    ''' Does nothing unless a user with a non-blank login name is signed in. The loop stops after
    ''' 100 cycles or as soon as _LoginOutTestRunning is cleared.
    ''' </summary>
    Private Async Sub TestLoginOutButton_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles TestLoginOutButton.Checked
        ' The name is captured before the first logout so that every later login prompt is
        ' pre-filled with the same user, even while CurrentUser is Nothing.
        Dim userLogin As String = CurrentUser?.LoginName
        If String.IsNullOrWhiteSpace(userLogin) = False Then
            _LoginOutTestRunning = True
            TestLoginOutButton.IsChecked = _LoginOutTestRunning

            Dim sw = Stopwatch.StartNew()


            Dim count = 0
            Dim workingSet As Long
            Dim pagedMemorySize As Long
            Dim threadCount As Integer

            While _LoginOutTestRunning And count < 100
                'wait for reactions to calm down
                TestLoginOutButton.Content = "Test Login/Logout " & count.ToString
                ' The baseline is taken at the start of the second pass, after one full
                ' logout/login cycle, so one-time setup of the first cycle is left out of the
                ' reported growth. If the loop ends before count reaches 1, the baseline stays 0
                ' and the report shows absolute values rather than differences.
                If count = 1 Then
                    'initial state - get memory and threads
                    Using currentProcess = Process.GetCurrentProcess
                        workingSet = currentProcess.WorkingSet64
                        pagedMemorySize = currentProcess.PagedMemorySize64
                        threadCount = currentProcess.Threads.Count
                    End Using
                End If
                ' CurrentUser is checked on each pass because the previous login prompt may have
                ' left no user signed in; logging out is skipped in that case.
                If CurrentUser IsNot Nothing Then
                    Await My.Application.LogoutAsync(Application.LogoutReasonEnum.MainMenuLogout, False)
                End If
                Await Task.Delay(1000)
                Await My.Application.PromptForLoginAsync(Application.LoginReasonEnum.MainWindowButtonClick, userLogin, False)
                Await Task.Delay(3000)
                count += 1
            End While

            sw.Stop()

            'get memory in use
            Dim sb = New StringBuilder
            sb.AppendLine($"Carried out {count} Login/out cycles")
            sb.AppendLine($"TimeTaken: {sw.Elapsed}")
            sb.AppendLine()

            Using currentProcess = Process.GetCurrentProcess
                ' Each figure is the current value minus the baseline, formatted with thousands
                ' separators. For example, a working set of 250,000,000 against a baseline of
                ' 240,000,000 prints 10,000,000.
                sb.AppendLine($"WorkingSet: {(currentProcess.WorkingSet64 - workingSet).ToString("N0")}")
                sb.AppendLine($"PagedMemorySize64: {(currentProcess.PagedMemorySize64 - pagedMemorySize).ToString("N0")}")
                sb.AppendLine($"ThreadCount: {(currentProcess.Threads.Count - threadCount).ToString("N0")}")
            End Using

            ' Clears the flag and unchecks the button itself, because reaching 100 cycles also
            ' ends the loop.
            _LoginOutTestRunning = False
            TestLoginOutButton.IsChecked = False
            MessageBox.Show(sb.ToString, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Async Sub TestChangeLayoutButton_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles TestChangeLayoutButton.Checked
        _ChangeLayoutTestRunning = True
        TestChangeLayoutButton.IsChecked = _ChangeLayoutTestRunning
        Dim switchCount As Integer = 0
        While _ChangeLayoutTestRunning
            ' Alternates between the last two local layouts. With five layouts it switches between
            ' index 3 and index 4, so one cycle takes about four seconds.
            LayoutManager.SelectLayoutByIndex(LayoutManager.AllLocalLayoutInfos.Count - 2)
            Await Task.Delay(2000)
            LayoutManager.SelectLayoutByIndex(LayoutManager.AllLocalLayoutInfos.Count - 1)
            Await Task.Delay(2000)
            ' The count only rises after both switches, so it counts complete back-and-forth
            ' cycles.
            switchCount += 1
        End While
        MessageBox.Show($"Carried out {switchCount} Layout switch cycles", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Async Sub TestSmartInfoButton_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles TestSmartInfoButton.Checked

        ' Uses the first media grid view tile found. If there is none, the test never starts and
        ' no message is shown.
        Dim editControl As MediaGridView = My.Application.GetFirstViewTileOfType(Of MediaGridView)()

        Dim itemCount As Integer = 0
        If editControl IsNot Nothing Then
            _SmartInfoTestRunning = True
            TestSmartInfoButton.IsChecked = _SmartInfoTestRunning
            While _SmartInfoTestRunning
                ' Each pass moves the selection down one item and then waits three seconds, so one
                ' counted cycle is one item selection.
                editControl.ScrollItemDownCommand.Execute()
                Await Task.Delay(3000)
                itemCount += 1
            End While
            editControl = Nothing

            MessageBox.Show($"Carried out {itemCount} Item selections cycles", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private Async Sub TestRibbonLeakButton_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles TestRibbonLeakButton.Checked

        Dim itemCount As Integer = 0
        _RibbonLeakTestRunning = True
        TestRibbonLeakButton.IsChecked = _RibbonLeakTestRunning
        While _RibbonLeakTestRunning
            ' A new view is created on every pass, so each cycle builds and tears down a complete
            ' control.
            Dim editControl As New MediaGridView() With {.Visibility = Visibility.Visible}
            MainGrid.Children.Add(editControl)
            ' Spans columns 0 to 4 and rows 0 to 9 with ZIndex 99, so the view is drawn over the
            ' other children of MainGrid while it is attached.
            Grid.SetColumn(editControl, 0)
            Grid.SetColumnSpan(editControl, 5)
            Grid.SetRow(editControl, 0)
            Grid.SetRowSpan(editControl, 10)
            Grid.SetZIndex(editControl, 99)
            Await Task.Delay(1000)
            ' After one second on screen the view is detached, then the loop waits another second
            ' before counting the cycle.
            MainGrid.Children.Remove(editControl)
            editControl = Nothing
            Await Task.Delay(1000)
            itemCount += 1
        End While
        MessageBox.Show($"Carried out {itemCount} Ribbon cycles", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)

    End Sub

    Private Async Sub TestClockButton_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles TestClockButton.Checked

        ' Uses the first active station. If there are no stations, or the station has no info, the
        ' handler does nothing.
        Dim stationInfo = ActiveStations?.FirstOrDefault?.ActiveStationInfo?.StationInfo
        If stationInfo IsNot Nothing Then
            Dim itemCount As Integer = 0
            _ClockLeakTestRunning = True
            TestClockButton.IsChecked = _ClockLeakTestRunning

            Dim scheduleId = 52
            ' The station attributes are looked up once and reused for every clock read in the
            ' loop.
            Dim stationAttributes = MyriadDatabase.GetStationAttributesId(stationInfo.StationId)

            While _ClockLeakTestRunning
                'get the station's first 'showclock'
                Dim stationClock As StationClock = Await MyriadDatabase.ScheduleStorage.ReadClockAsync(scheduleId, Nothing, stationAttributes, False, False)
                If stationClock IsNot Nothing Then

                    'update stations meta count increment so as not to overwrite other items
                    MyriadDatabase.ScheduleStorage.ReadStationsItemCounts(stationAttributes, False)

                    Dim onClockClickEnableClockSettingsFlags As EditClockWindow.EnableClockSettingsFlags = CType(65535, EditClockWindow.EnableClockSettingsFlags)
                    Dim clockEditorWindow = New EditClockWindow(MyriadDatabase, stationInfo, stationClock, onClockClickEnableClockSettingsFlags, True, DirectoryDatabase, CurrentUser, My.Application) With {.Owner = Me, .StoreClockInDatabase = True}

                    Dim lastScheduleEditPreferences = CurrentUser?.Preferences?.ScheduleEdit
                    If lastScheduleEditPreferences IsNot Nothing Then
                        ' The saved position is used only when its width is greater than zero, and
                        ' the window is then kept on screen. Otherwise the editor is centred over
                        ' the main window.
                        If lastScheduleEditPreferences.ClockEditorWindowLastPosition.Width > 0 Then
                            clockEditorWindow.Left = lastScheduleEditPreferences.ClockEditorWindowLastPosition.Left
                            clockEditorWindow.Top = lastScheduleEditPreferences.ClockEditorWindowLastPosition.Top
                            clockEditorWindow.Width = lastScheduleEditPreferences.ClockEditorWindowLastPosition.Width
                            clockEditorWindow.Height = lastScheduleEditPreferences.ClockEditorWindowLastPosition.Height
                            HelperWpf.EnsureWindowIsOnScreen(clockEditorWindow)
                        Else
                            HelperWpf.CenterOverElement(clockEditorWindow, Me)
                        End If
                    Else
                        HelperWpf.CenterOverElement(clockEditorWindow, Me)
                    End If
                    ' The Closed handler is attached before Show, so it also runs for the Close
                    ' call the loop makes three seconds later.
                    AddHandler clockEditorWindow.Closed, AddressOf ClockEditorWindow_OnClosed
                    clockEditorWindow.Show()


                    Await Task.Delay(3000)
                    clockEditorWindow.Close()
                    clockEditorWindow = Nothing
                    Await Task.Delay(1000)

                    itemCount += 1
                Else
                    ' When no clock can be read, the test stops itself, unchecks the button and
                    ' still reports the cycles completed so far.
                    _ClockLeakTestRunning = False
                    TestClockButton.IsChecked = False
                    Exit While
                End If
            End While
            MessageBox.Show($"Carried out {itemCount} Clock cycles", ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)

        End If

    End Sub

#End Region


End Class
