' Runs the playout application's login sequence and returns True only when a user ends up fully
' logged in. A forced username is tried first; otherwise the directory login dialog runs, followed
' by an optional one-time PIN setup prompt. Control then passes through possible promotion of a
' sole user to an Admin group, conversion of the directory user into a MyriadUser, loading of
' preferences and permissions, and station access checks. Last come the theme, the per-window tile
' preferences, and notifying every main window. IsLoginProcessActive is set True on entry and
' reset to False before each Return.
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.UI
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Publishing6
Imports Newtonsoft.Json


Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' reason decides whether Windows auto-login is tried, forceLoginUsername bypasses the login
    ''' dialog when it names a readable contact, and silentMode suppresses message boxes and the PIN
    ''' prompt.
    ''' </summary>
    Friend Async Function PromptForLoginAsync(reason As LoginReasonEnum, forceLoginUsername As String, silentMode As Boolean) As Task(Of Boolean)

        Debug.EnterMethod()

        ' Marks a login as in progress for other code; every Return below resets it to False
        ' first.
        Me.IsLoginProcessActive = True
        Me.AppMetrics.TrackEvent("PromptForLogin", Common6.Metrics.GetPropertiesFromPairsArray("reason", reason.ToString), Nothing)

        Dim directoryDb = Me.DirectoryDatabase
        Dim doLogout As Boolean = False

        ' A null or empty name fails this comparison in Visual Basic, so only a real name attempts
        ' the forced login.
        If forceLoginUsername > "" Then
            Try
                Dim contact = Await directoryDb.ReadContactAsync(forceLoginUsername, Me.CmdLineSilent)

                If contact IsNot Nothing Then
                    ' Despite its name, doLogout holds what LoginContact returns for the forced
                    ' contact; True skips the whole interactive login block below.
                    doLogout = directoryDb.LoginContact(contact, Me.CmdLineSilent)
                End If
            Catch ex As Exception
                ' A failed forced login is reported only outside silent mode and then falls
                ' through to the normal login dialog.
                If Not silentMode Then
                    MessageBox.Show(String.Format(GeneralResources.LoginFailedErrorText, Environment.NewLine, ex.Message),
                                    GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
            End Try
        End If

        'Tell the user who was logged in - except if we are in console from settings mode
        'because it is impossible to view the messagebox in this mode 

        If Not doLogout Then

            Try
                Dim useCurentWindowsUserName As Boolean = False
                Dim userNameToStart As String = ""

                ' Windows user auto-login is offered only at startup and only if the directory
                ' settings allow it, never on later re-logins.
                If reason = LoginReasonEnum.Startup Then

                    useCurentWindowsUserName = Me.PlayoutSettings.Directory.AttemptAutoLoginOnStartup

                End If

                ' Pre-fills the dialog with the name saved by My.Settings.LastLoginName at the end
                ' of the previous successful login.
                If Me.PlayoutSettings.Directory.RememberLastLoginName Then

                    userNameToStart = My.Settings.LastLoginName

                End If

                ' When no login-enabled contacts exist and automatic user creation is on, a
                ' contact is created for the Windows login so someone can get in; any error is
                ' ignored so the dialog still appears.
                Try
                    Dim contactCount As Integer = Await directoryDb.ReadNumberLoginEnabledContactsAsync(True, True)
                    ' Automatic Create User
                    If contactCount <= 0 AndAlso directoryDb.DirectorySettings.AutomaticallyAddUsers Then
                        'an administrator has not set up the rights yet
                        Await directoryDb.CreateContactForWindowsLoginAsync(CmdLineSilent)
                    End If
                Catch ex As Exception

                End Try

                ' False from the dialog means the login was cancelled or failed, so nothing after
                ' this point runs.
                If Await DirectoryUIMethods.LoginAsync(directoryDb, Me.MainWindow, useCurentWindowsUserName, userNameToStart, silentMode) = False Then
                    Me.IsLoginProcessActive = False
                    Return False
                End If

                ' The PIN prompt is shown only when MFA is enabled for local authentication, the
                ' user is not exempt or a system account, and the user was not auto-logged-in
                ' under the same Windows name.
                If Not silentMode AndAlso directoryDb.DirectorySettings.IsMFAEnabled AndAlso directoryDb.DirectorySettings.IsMFAEnabledLocalAuth AndAlso Not directoryDb.CurrentUser.LoginDisableMFA AndAlso
                    Not directoryDb.CurrentUser.IsSystemAccount _
                    AndAlso Not (useCurentWindowsUserName AndAlso Environment.UserName.Equals(directoryDb.CurrentUser.LoginName, StringComparison.InvariantCultureIgnoreCase)) Then

                    Try
                        'check if the user has a PIN setup
                        Dim otpKey As String = Await directoryDb.ReadUserOTPKeyAsync(directoryDb.CurrentUser.Reference)

                        ' An empty or whitespace OTP key means no PIN exists yet; Yes is the
                        ' default answer and opens the PIN management dialog. Errors here are
                        ' swallowed so they never block the login.
                        If String.IsNullOrWhiteSpace(otpKey) _
                                    AndAlso MessageBox.Show(DatabaseResources.SysAdminSetupExtraSecurityNeedOneTimePinText,
                                        GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Information, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                            Await DirectoryUIMethods.ShowManageContactOTPAsync(directoryDb, Me.MainWindow, directoryDb.CurrentUser.Reference)
                        End If
                    Catch ex As Exception

                    End Try

                End If

            Catch ex As Exception
                ' Any unexpected error in the interactive block aborts the login with False.
                Me.IsLoginProcessActive = False
                Debug.ExitMethod("Failed")
                Return False
            End Try

        End If

        ' Recounted after login; if the read fails the count stays 0, so the promotion below needs
        ' security group 1 and exactly one login-enabled contact.
        Dim contactCountV2 As Integer = 0
        Try
            contactCountV2 = Await directoryDb.ReadNumberLoginEnabledContactsAsync(True, True)
        Catch ex As Exception

        End Try
        ' If the user is administrator and there aren't other admins, then we will upgrade this user to have the Admin Security level
        ' Possibility of the last admin/manager accidental downgraded by the user
        If directoryDb.CurrentUser.SecurityGroup = 1 AndAlso contactCountV2 = 1 Then

            ' Only the first group returned for the name "Admin" is used; no match leaves the user
            ' unchanged.
            Dim adminGroups = Await directoryDb.ReadSecurityGroupsByNameAsync("Admin", True)
            If adminGroups?.Any Then
                Dim contact = Await directoryDb.ReadContactAsync(directoryDb.CurrentUser.Reference, True)
                If contact IsNot Nothing Then
                    contact.SecurityGroup = adminGroups.FirstOrDefault().Reference
                    ' After a successful write the contact is re-read and the session is logged
                    ' out and in again, so CurrentUser reflects the stored record with its new
                    ' group.
                    If Await directoryDb.WriteContactAsync(contact, True) Then
                        'get fresh copy with updated Stmt field etc
                        'get the contact directly from the database
                        contact = Await directoryDb.ReadContactAsync(contact.Reference, True)

                        If contact IsNot Nothing Then
                            Await directoryDb.LogoutAsync()
                            directoryDb.LoginContact(contact, True)
                        End If
                        directoryDb.CurrentUser.SecurityGroup = contact.SecurityGroup
                    End If
                End If
            End If

        End If

        ' CloneInto copies the directory user's data into a MyriadUser, which then replaces
        ' CurrentUser so the preferences and permissions below can be attached to it.
        Dim myriadUser As New MyriadUser()
        directoryDb.CurrentUser.CloneInto(myriadUser)

        directoryDb.CurrentUser = myriadUser

        'save last login name for next startup
        My.Settings.LastLoginName = myriadUser.LoginName

        'do not propagate this exception to the calling code
        Try
            ' Failing to persist the last login name must not fail the login.
            My.Settings.Save()
        Catch ex2 As Exception

        End Try

        'we don't need to save the user at this point

        'load preferences
        Dim userPreferences As Preferences = Preferences.LoadUserPreferences(myriadUser.LoginName, Me.SharedSettings.FileLocations.Users, Me.CmdLineSilent)

        ' Without preferences the login is abandoned and returns False.
        If userPreferences Is Nothing Then
            'failed to load user preferences for this user
            Me.IsLoginProcessActive = False
            Debug.ExitMethod("failed to Preferences.LoadUserPreferences")

            Return False
        Else
            myriadUser.Preferences = userPreferences
            myriadUser.Preferences.SendPreferenceMetrics()
            ' Permissions must be filled here because the home item, OS warning and station checks
            ' below all read MyriadPermissions.
            myriadUser.FillMyriadPermissions()

            'if home item is null, then set for the first time and save
            If myriadUser.Preferences.MediaItems.HomeItemMediaId = 0 Then
                ' A home item of 0 is replaced by the start of the user's personal media range
                ' when it is positive, e.g. a range starting at 5000 gives HomeItemMediaId 5000;
                ' otherwise it stays 0.
                If myriadUser.MyriadPermissions?.MediaItems IsNot Nothing Then
                    If myriadUser.MyriadPermissions.MediaItems.PersonalMediaRangeStartId > 0 Then
                        myriadUser.Preferences.MediaItems.HomeItemMediaId = myriadUser.MyriadPermissions.MediaItems.PersonalMediaRangeStartId
                    End If
                End If
            End If

            ' Only users who may edit application settings see this warning, and only on Windows
            ' versions below 10; answering No sets HideOSWarningMessage so the warning is not
            ' shown again.
            If myriadUser.MyriadPermissions.General.CanEditApplicationSettings AndAlso Not myriadUser.Preferences.General.HideOSWarningMessage _
            AndAlso Environment.OSVersion.Version.Major < 10 Then
                Dim osDescription = System.Runtime.InteropServices.RuntimeInformation.OSDescription
                If MessageBox.Show(DatabaseResources.RunningOlderVersionOfWindowsText, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                    myriadUser.Preferences.General.HideOSWarningMessage = True
                End If
            End If

            ' Users who can edit database settings skip every station restriction check.
            If Not myriadUser.MyriadPermissions.General.CanEditDatabaseSettings Then

                With myriadUser.MyriadPermissions
                    Dim logRestrictStationAccess As Boolean = .Log.RestrictStationAccess

                    'if true then check if the user has access to any stations
                    If logRestrictStationAccess Then

                        ' Two checks run in order: access to this database at all, then access to
                        ' at least one of the stations currently open.
                        Dim databaseName As String = Me.MyriadDatabase.DatabaseName

                        'check if myria user can access this database
                        If Not .CanUserAccessDatabase(databaseName) Then

                            'log the event to the directory
                            Dim eventItem As New EventItem
                            With eventItem
                                .EventDateUtc = DateTime.UtcNow
                                .ApplicationAreaId = ApplicationAreaEnum.Playout
                                .EventId = DirectoryEventIDEnum.MediaLibraryActivity
                                .Status = DirectoryEventStatusEnum.Success
                                .Notes = $"User '{myriadUser.LoginName}' did not have access to any station in the '{databaseName}' database"
                            End With

                            ' The event is sent without Await, so the logout below proceeds
                            ' without waiting for it.
                            AddEventToDirectoryAsync(eventItem)

                            If Not silentMode Then
                                MessageBox.Show("You do not have permissions to access any Stations in this Database", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                            End If

                            'immediately logout
                            Await Me.DirectoryDatabase.LogoutAsync()
                            Me.IsLoginProcessActive = False
                            Debug.ExitMethod("User does not have access to the Myriad Database")

                            Return False

                        End If

                        'must always check after logging them in 
                        If Me.ActiveStations.Count > 0 Then

                            Dim hasAccess As Boolean = False

                            ' Access to any single open station is enough to set hasAccess; the
                            ' loop still visits every key.
                            For Each stationId As Integer In Me.ActiveStations.Keys
                                If .CanUserAccessStation(databaseName, stationId) Then
                                    hasAccess = True
                                End If
                            Next

                            If Not hasAccess Then

                                If Not silentMode Then

                                    MessageBox.Show("You cannot Login as you do not have permissions to access any of the Stations that are currently open", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)

                                End If

                                'log the event to the directory
                                Dim eventItem As New EventItem
                                With eventItem
                                    .EventDateUtc = DateTime.UtcNow
                                    .ApplicationAreaId = ApplicationAreaEnum.Playout
                                    .EventId = DirectoryEventIDEnum.MediaLibraryActivity
                                    .Status = DirectoryEventStatusEnum.Success
                                    .Notes = $"User '{myriadUser.LoginName}' did not have access to any opened stations in the '{databaseName}' database"
                                End With

                                AddEventToDirectoryAsync(eventItem)

                                Await Me.DirectoryDatabase.LogoutAsync()
                                Me.IsLoginProcessActive = False
                                Debug.ExitMethod("User does not have access to any of the open stations")

                                Return False

                            End If
                        End If

                    End If
                End With
            End If
        End If

        'establish the current theme of the application on the dictionaries loaded - then redraw all windows
        TelerikMethods.SetTheme(myriadUser.Preferences.General.PlayoutTheme, Me.Resources.MergedDictionaries)

        ' UpdateTheme is called after SetTheme has merged the chosen theme into the application
        ' dictionaries, so open windows redraw with it.
        UpdateTheme()

        'establish user's last directory state
        Dim preferencesFilename As String = IO.Path.Combine(myriadUser.Preferences.BaseDirectory, "OtherPreferences6x.xml")

        'for backwards compatibility (if new version is not present)
        If Not CheckFileExists(preferencesFilename) Then
            ' Falls back from OtherPreferences6x.xml to OtherPreferences6.xml when the newer file
            ' is absent.
            preferencesFilename = IO.Path.Combine(myriadUser.Preferences.BaseDirectory, "OtherPreferences6.xml")
        End If

        'if we have an old v5 file then convert it
        If Not CheckFileExists(preferencesFilename) Then
            ' If neither file exists, the old OtherPreferences.xml is converted into the
            ' OtherPreferences6.xml path chosen above, which is then read.
            DbCoreMethods.ConvertV5FileToV6(IO.Path.Combine(myriadUser.Preferences.BaseDirectory, "OtherPreferences.xml"), preferencesFilename)
        End If


        ' If no tile preferences are read, the window preference properties below keep whatever
        ' values they already had.
        Dim tilePreferences As TilePreferencesDictionary = DesktopAppShared.ReadUserTilePreferences(preferencesFilename)

        If tilePreferences IsNot Nothing Then
            'mediareport
            Dim mediaReportKey As String = "MediaReportWindow.MediaLibraryView"

            ' Each window's preferences are read in its own Try, so a wrong stored type only
            ' resets that one window to defaults.
            Try
                If tilePreferences.ContainsKey(mediaReportKey) Then
                    MediaReportWindowPreferences = CType(tilePreferences.Item(mediaReportKey), MediaLibraryTilePreferences)
                Else
                    MediaReportWindowPreferences = New MediaLibraryTilePreferences()
                End If

            Catch ex As Exception
                MediaReportWindowPreferences = New MediaLibraryTilePreferences()
            End Try

            ' Smart info auto-show is forced off for the media report window whatever the stored
            ' value was.
            MediaReportWindowPreferences.AutoShowSmartInfo = False

            Try
                Dim replicateMediaWindowKey As String = "ReplicateMediaWindow.MediaLibraryView"

                If tilePreferences.ContainsKey(replicateMediaWindowKey) Then
                    ReplicateMediaWindowLibraryPreferences = CType(tilePreferences.Item(replicateMediaWindowKey), MediaLibraryTilePreferences)
                Else
                    ReplicateMediaWindowLibraryPreferences = New MediaLibraryTilePreferences()
                End If

            Catch ex As Exception
                ReplicateMediaWindowLibraryPreferences = New MediaLibraryTilePreferences()
            End Try

            Try
                'log window
                Dim logWindowKey2 As String = "LogWindow"

                ' The "LogWindow" key is preferred. Otherwise an older "LogWindow.LogView" entry
                ' of type LogTilePreferences is converted by a JSON round trip, which carries over
                ' properties whose serialized names match and leaves the others at their defaults.
                If tilePreferences.ContainsKey(logWindowKey2) Then
                    LogWindowPreferences = CType(tilePreferences.Item(logWindowKey2), LogWindowPreferences)
                Else
                    Dim logWindowKey As String = "LogWindow.LogView"
                    If tilePreferences.ContainsKey(logWindowKey) Then
                        Dim value = tilePreferences.Item(logWindowKey)
                        If TypeOf value Is LogTilePreferences Then
                            value = JsonConvert.DeserializeObject(Of LogWindowPreferences)(JsonConvert.SerializeObject(value))
                            LogWindowPreferences = CType(value, LogWindowPreferences)
                        Else
                            LogWindowPreferences = New LogWindowPreferences()
                        End If

                    Else
                        LogWindowPreferences = New LogWindowPreferences()
                    End If
                End If
            Catch ex As Exception
                LogWindowPreferences = New LogWindowPreferences()
            End Try

            Try
                Dim mediaGridWindowKey As String = "MediaGridWindow.MediaGridView"

                If tilePreferences.ContainsKey(mediaGridWindowKey) Then
                    MediaGridWindowPreferences = CType(tilePreferences.Item(mediaGridWindowKey), MediaGridTilePreferences)
                Else
                    MediaGridWindowPreferences = New MediaGridTilePreferences()
                End If
            Catch ex As Exception
                MediaGridWindowPreferences = New MediaGridTilePreferences()
            End Try

        End If

        ' CurrentUser must be set before ProcessCurrentUserChangeAsync, which handles the change
        ' for the new user and the given reason.
        Me.CurrentUser = myriadUser

        Await ProcessCurrentUserChangeAsync(reason)

        ' Only clears the local variable; Me.DirectoryDatabase keeps the same object and its
        ' logged-in user.
        directoryDb = Nothing

        'Update all of the windows with the new user preferences

        Me.AllMainWindows.ToList().ForEach(Sub(w) w.ProcessUserLogin(Me.CurrentUser))

        ' In command-line silent mode application message boxes stay suppressed after login.
        If Not Me.CmdLineSilent Then

            'reset the message box display flag
            Me.SuppressApplicationMessageBoxes = False

        End If

        ' Interlocked keeps the login count correct even if it is changed from another thread.
        System.Threading.Interlocked.Increment(LoginCount)

        Me.IsLoginProcessActive = False

        Debug.ExitMethod("Completed")

        Return True

    End Function

End Class
