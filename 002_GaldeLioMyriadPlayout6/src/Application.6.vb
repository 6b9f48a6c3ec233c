Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DbCoreShared
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI.MediaImportWizard
Imports GaldeLio.MyriadDatabaseCore6.UI.PromoOnly
Imports GaldeLio.MyriadDatabaseCore6.UI.Reports
Imports GaldeLio.MyriadDatabaseCore6.UI.Schedule
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadPlayout6.Layouts
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Publishing6
Imports NetSparkle
Imports System.IO
Imports System.Windows

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' App-specific logout tasks
    ''' </summary>
    ''' <param name="reason">The reason for logging out</param>
    ''' <param name="promptForLogin">Whether to prompt for login after logout is complete</param>
    Friend Async Function LogoutAsync(reason As LogoutReasonEnum, promptForLogin As Boolean) As Task(Of Boolean)
        My.Application.AppMetrics.TrackEvent("Logout", GetPropertiesFromPairsArray("reason", reason.ToString()))

        ' With no user logged in there is nothing to save or sign out, so this returns at once;
        ' the logout metric above is still recorded.
        If My.Application.CurrentUser Is Nothing Then
            Debug.WriteLine("No user logged in")
            Return True
        End If

        'close all windows that work with the user-specific preferences object, these windows are named per user and are user-specific
        My.Application.AllMainWindows.ToList.ForEach(Sub(w) w.CloseMainWindow(True))

        ' Only a main-menu logout gives open editors a chance to cancel; for any other reason they
        ' are closed below without a prompt.
        If reason = LogoutReasonEnum.MainMenuLogout Then
            'cancel all smooth edit windows, so that PropertyChanged on aggregates and formats reset, etc.
            Dim seWindow As SmoothEditWindow
            For Each w As Window In My.Application.Windows
                seWindow = TryCast(w, SmoothEditWindow)
                If seWindow IsNot Nothing Then
                    ' A True result from CancelHideAsync means the user chose to keep editing, so
                    ' logout stops here. The function returns True on every path, so the result
                    ' does not show whether logout went ahead.
                    If Not Await seWindow.CancelHideAsync() Then
                        Await seWindow.CloseMeAsync(False)
                    Else
                        Debug.WriteLine("User cancelled via Media Editor")
                        Return True
                    End If
                End If

                Dim clockSetWindow As ClockAssignmentSetWindow = TryCast(w, ClockAssignmentSetWindow)
                If clockSetWindow IsNot Nothing Then
                    ' Cancelling here also stops logout; otherwise the set is marked unedited so
                    ' that closing it does not save the changes.
                    If Await clockSetWindow.PromptCancelCloseAsync() Then
                        Debug.WriteLine("User cancelled via ClockAssignmentSetWindow")
                        Return True
                    Else
                        Try
                            'ensure that changes are not saved when cancelled
                            clockSetWindow.AssignmentViewModel.ClockAssignmentSet.IsEdited = False

                            'need to close when logout past this point to ensure preferences are written properly and ClockAssignmentViewModel instances from runtime aren't used when a new user logs in
                            clockSetWindow.Close()
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
        End If

        'close all open windows created under the current user
        For Each w As Window In My.Application.Windows
            If TypeOf w Is SegueEditorWindow _
                OrElse TypeOf w Is MediaReportWindow _
                OrElse TypeOf w Is MediaGridWindow _
                OrElse TypeOf w Is LogWindow _
                OrElse TypeOf w Is PlayLogsReportWindow _
                OrElse TypeOf w Is SimpleHtmlWindow _
                OrElse TypeOf w Is ClockAssignmentSetWindow _
                OrElse TypeOf w Is EditClockWindow _
                OrElse TypeOf w Is ReportWindow _
                OrElse TypeOf w Is MediaImportWizardWindow _
                OrElse TypeOf w Is UpdateMediaInfoWizardWindow _
                OrElse TypeOf w Is SearchPromoOnlyWindow _
                OrElse TypeOf w Is SmoothEditWindow _
            Then
                ' Close errors are swallowed so that one failing window does not stop the others
                ' from closing.
                Try
                    w.Close()
                Catch ex As Exception
                End Try
            End If

            If TypeOf w Is LayoutEditorWindow Then
                Try
                    w.Close()
                Catch ex As Exception
                End Try
            End If
        Next

        'If app is set to close stations on logout, do a close on all open ones
        'Skip if in multi-station mode (will use protocol to close all later)
        If My.Application.PlayoutSettings.Directory.CloseStationOnLogout AndAlso Not My.Application.PlayoutSettings.MultiStationEnabled Then
            ' Iterating a snapshot keeps the loop valid if closing a station changes
            ' ActiveStations.
            For Each activeStationInfo In ActiveStations.Values.ToList
                With activeStationInfo
                    ' A station whose Qae reports any mode other than Disconnected is left open;
                    ' it is closed only when the state is missing or disconnected.
                    If CType(.Qae, QaeBase)?.QaeState IsNot Nothing AndAlso CType(.Qae, QaeBase).QaeState.Mode <> QaeModeEnum.Disconnected Then
                        'noop
                    Else
                        Await CloseStationAsync(activeStationInfo, CloseStationReasonEnum.UserLogout, False)
                    End If
                End With
            Next
        End If


        ' Preferences must be written while CurrentUser is still set, because it is cleared
        ' straight after this block.
        With My.Application.CurrentUser.Preferences
            ' Tile preferences are written only when the main window has an active layout.
            If My.Application.MainPlayoutWindow?.LayoutManager?.ActiveLayout IsNot Nothing Then
                My.Application.LayoutManager.WriteUserTilePreferences()
            End If

            'For Library Browser, etc.
            Dim windowPreferences As New TilePreferencesDictionary

            ' Only window preferences that exist are added, so views never opened this session get
            ' no entry in the file.
            If Me.MediaReportWindowPreferences IsNot Nothing Then
                windowPreferences.Add("MediaReportWindow.MediaLibraryView", Me.MediaReportWindowPreferences)
            End If

            If Me.ReplicateMediaWindowLibraryPreferences IsNot Nothing Then
                windowPreferences.Add("ReplicateMediaWindow.MediaLibraryView", Me.ReplicateMediaWindowLibraryPreferences)
            End If

            If Me.LogWindowPreferences IsNot Nothing Then
                windowPreferences.Add("LogWindow", Me.LogWindowPreferences)
            End If

            If Me.MediaGridWindowPreferences IsNot Nothing Then
                windowPreferences.Add("MediaGridWindow.MediaGridView", Me.MediaGridWindowPreferences)
            End If

            DesktopAppShared.WriteUserTilePreferences(Path.Combine(.BaseDirectory, "OtherPreferences6x.xml"), windowPreferences)

            .SavePreferences()
            .SendPreferenceMetrics()
        End With

        My.Application.CurrentUser = Nothing
        Await ProcessCurrentUserChangeAsync(LoginReasonEnum.PostLogout)

        ' Directory sign-out failures are ignored so that the theme is still reset and the login
        ' prompt can still appear.
        If My.Application?.DirectoryDatabase IsNot Nothing Then
            Try
                Await My.Application.DirectoryDatabase.LogoutAsync()
            Catch ex As Exception
                'ignore
            End Try
        End If

        'reset the theme (which gets changed by the theme picker dialog itself -- and any other presentationally relevant "global" settings 
        TelerikMethods.SetTheme(TelerikMethods.ThemeEnum.Windows8Touch, My.Application.Resources.MergedDictionaries)

        Me.UpdateTheme()

        'another silly hack to allow the app to essentially choose whether to load plugin assemblies and print warnings because of common assemblies
        'must be set before dispatching an event
        My.Application.SuppressApplicationMessageBoxes = True

        ' The login is queued on the dispatcher and not awaited, so it runs after this function
        ' has returned.
        If promptForLogin Then
            'just pop it onto the dispatcher and let it handle it
            Application.Current.Dispatcher.InvokeAsync(AddressOf LoginAsync)
        End If

        Return True
    End Function

End Class
