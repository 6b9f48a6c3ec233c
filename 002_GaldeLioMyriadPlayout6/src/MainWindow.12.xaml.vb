' Handles the main window's menu items and buttons for a mAirList import test run, opening and
' closing stations, logging in and out, and the directory account and settings screens. Most
' handlers pass the work straight to async methods on My.Application or DirectoryUIMethods, with a
' reason enum that says where the request came from. A station cannot be closed while its Qae
' state reports running. Closing a station or logging out first asks a Yes/No question, with No as
' the default button. The handlers are Async Sub, so the UI stays responsive while they await, but
' no caller can await them.
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Database
Imports GaldeLio.MyriadDatabaseCore6.DatabaseBase
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadMediaEditorCore6.ViewModels
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.DatabaseBase
Imports GaldeLio.MyriadPlayoutCore6.UserDataClasses
Imports GaldeLio.MyriadPlayoutCore6.UserDataClasses.Database
Imports GaldeLio.MyriadPlayoutCore6.UserDataClasses.Database.PlayoutDatabase
Imports Telerik.Windows.Controls
Imports GaldeLio.ResX

Imports Telerik.Windows.Controls.Navigation

Partial Class MainWindow
    Inherits Window

    ''' <summary>
    ''' The progress window is shown before the tester exists because the tester is built around the
    ''' window's Progress object. The window is closed on both the success path and the error path.
    ''' </summary>
    Private Async Sub TestmAirListUpgradeButton_Click(sender As Object, e As RoutedEventArgs) Handles TestmAirListUpgradeButton.Click

        ' Show progress window for testing
        Dim progressWindow As New Common6.UI.ProgressBarWindow(New Common6.ProgressClass())
        progressWindow.Owner = Me
        progressWindow.Title = "Running mAirList Tests"
        progressWindow.Show()

        ' Declared outside the Try so that the cleanup after End Try can reach it. If the
        ' constructor throws, it stays Nothing and cleanup is skipped.
        Dim tester As MyriadDatabaseCore6.mAirListTests = Nothing

        Try
            ' Create tester
            tester = New MyriadDatabaseCore6.mAirListTests(Me.MyriadDatabase,
                                                           progressWindow.Progress,
                                                           3933,
                                                           3933)

            ' Initialize test environment
            Call tester.InitialiseTest()

            ' Only import test 03 is run by this button.
            Await tester.TestImport_03_Async

            progressWindow.Close

            MessageBox.Show("mAirList tests completed.", "Testing Complete", MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As Exception

            progressWindow.Close
            MessageBox.Show("An error occurred during mAirList testing: " & ex.Message, "Testing Error", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

        ' Clean up
        If tester IsNot Nothing Then
            ' Cleanup runs after success and after failure alike, because the Catch handles every
            ' exception and lets execution continue here.
            tester.CleanupTest()
        End If
    End Sub

    ''' <summary>
    ''' Closes the given station after the user confirms. A Nothing argument is ignored.
    ''' </summary>
    Private Async Sub ExecuteCloseStationAsync(activeStation As ActiveStationInfo)
        If activeStation Is Nothing Then Exit Sub

        ' A station whose Qae state is running is refused, and the message tells the user to
        ' switch to standby first.
        If activeStation.Qae IsNot Nothing AndAlso CType(activeStation.Qae, QaeBase).QaeState.IsRunning Then
            MessageBox.Show(DatabaseResources.YouCannotCloseStationBecauseLogRunningChangeToStandbyThenTryAgainText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub

        Else
            ' The station name and a line break are passed as the format arguments. Defaulting to
            ' No means pressing Enter does not close the station.
            Dim response As MessageBoxResult = MessageBox.Show(String.Format(PlayoutStringResources.AreYouSureYouWantToCloseThisWillNotStopAudioPlayingLogNotWillContinueToPlayRunningText, activeStation.StationInfo.StationName, vbNewLine), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
            If response = MessageBoxResult.No Then Exit Sub
            Await My.Application.CloseStationAsync(activeStation, Application.CloseStationReasonEnum.MainMenuCloseStation, False)
        End If
    End Sub

    Private Async Sub OpenStationMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles OpenStationMenuItem.Click
        Await My.Application.PromptOpenStationAsync(Application.LoginReasonEnum.MainMenuLogin, False)
    End Sub

    Private Async Sub CloseStationMenu_Click(sender As Object, e As RoutedEventArgs) Handles CloseStationMenu.Click
        ' In a no main window close station menu will close the last focused station.
        If ActiveStations.Count = 0 Then Exit Sub
        ' The first entry in ActiveStations is the station that gets closed.
        Dim MyActiveStation As ActiveStationInfo = ActiveStations?.FirstOrDefault?.ActiveStationInfo
        If MyActiveStation Is Nothing Then
            Exit Sub
        Else
            ' The null-conditional means that when Qae or its state is Nothing, the running check
            ' is passed over and the confirmation prompt is shown.
            If CType(MyActiveStation.Qae, QaeBase)?.QaeState IsNot Nothing AndAlso CType(MyActiveStation.Qae, QaeBase).QaeState.IsRunning Then

                MessageBox.Show(DatabaseResources.YouCannotCloseStationBecauseLogRunningChangeToStandbyThenTryAgainText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            Else
                ' Unlike ExecuteCloseStationAsync, this prompt receives only a line break, not a
                ' station name.
                Dim response As MessageBoxResult = MessageBox.Show(String.Format(PlayoutStringResources.AreYouSureYouWantToCloseThisStationThisWillNotStopAudioPlayingLogNotWillContinueToPlayRunningText, vbNewLine), GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                If response = MessageBoxResult.No Then Exit Sub
                Await My.Application.CloseStationAsync(MyActiveStation, Application.CloseStationReasonEnum.MainMenuCloseStation, False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The menu item and LoginButton open the same login prompt and differ only in the reason
    ''' value, so the callee can tell where the request came from.
    ''' </summary>
    Private Async Sub LoginMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles LoginMenuItem.Click
        Await My.Application.PromptForLoginAsync(Application.LoginReasonEnum.MainMenuLogin, Nothing, False)
    End Sub

    Private Async Sub LoginButton_Click(sender As Object, e As RoutedEventArgs) Handles LoginButton.Click
        Await My.Application.PromptForLoginAsync(Application.LoginReasonEnum.MainWindowButtonClick, Nothing, False)
    End Sub

    Private Async Sub LogoutMenu_Click(sender As Object, e As RoutedEventArgs) Handles LogoutMenu.Click
        ' With no user logged in there is nothing to log out of, so the prompt is skipped.
        If _CurrentUser Is Nothing Then Exit Sub
        Dim msgResponse As MessageBoxResult
        msgResponse = MessageBox.Show(String.Format(PlayoutStringResources.LogoutOfMyriadPlayoutLogWillContinueToPlayPromptText, vbNewLine), GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
        If msgResponse = MessageBoxResult.No Then Exit Sub
        Await My.Application.LogoutAsync(Application.LogoutReasonEnum.MainMenuLogout, True)
    End Sub

    Private Async Sub ManageMyAccountAsync()
        ' CurrentUser is cast to Contact to get its Reference, which identifies the account to
        ' manage. The window is passed as a FrameworkElement.
        Await DirectoryUIMethods.ManageMyAccountAsync(My.Application.DirectoryDatabase, CType(Me, FrameworkElement), CType(CurrentUser, Contact).Reference)
    End Sub

    Private Async Sub DirectorySettingsMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles DirectorySettingsMenuItem.Click
        ' UserManagement.EditSecurityGroupPermissionsAsync is passed as a delegate, so the
        ' settings screen can call back into it to edit security group permissions.
        Await DirectoryUIMethods.ShowSettingsAsync(My.Application.DirectoryDatabase, cType(Me, FrameworkElement), AddressOf UserManagement.EditSecurityGroupPermissionsAsync)
    End Sub

End Class
