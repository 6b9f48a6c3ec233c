' Runs the wizard's final setup as one async routine: it finds or creates the station's SQL
' database, optionally opens the directory database for security, saves the file and database
' locations into the shared settings profile, and, for a database created in this run, writes the
' station details and logo. Each stage reports into its own ProgressItem, and all of them are held
' in SetupProgressActions. The stages must run in this order because later ones depend on
' SelectedDatabase and the connection string settled earlier. Any failure returns False.
' IsNewDatabase is set on every exit, but _SetupDuration is set only on success.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports SetupWizardResources = GaldeLio.MyriadPlayout6.My.Resources.SetupWizardResources
Imports DatabaseResources = GaldeLio.MyriadPlayout6.My.Resources.DatabaseResources

Partial Friend Class SetupWizard
  Inherits Window

  ''' <summary>
  ''' Returns True only when every stage completes. A rejected name, a failed creation, a directory
  ''' failure, a failed save, a validation result of 0 or 1, or an unhandled exception all return
  ''' False.
  ''' </summary>
  Private Async Function RunDatabaseAndStationSetup() As Task(Of Boolean)

    Const METHOD_NAME = "RunDatabaseAndStationSetup"

    EnterMethod2(DebugMode.Setup, "", METHOD_NAME)

    ' Only the CreateDatabase call inside the background task sets this. It later decides whether
    ' station info is written, and Finally copies it to IsNewDatabase.
    Dim bNewDatabase As Boolean = False

    Dim setupStopwatch = Stopwatch.StartNew()

    Dim sProfileName = Application.ProfileName

    Try

      Dim progress = New ProgressClass With {.MultiLineCaption = SetupWizardResources.SettingUpMyriadColonText, .MultiLine = True, .ShowSuccess = True}
      Dim pDatabase = New ProgressItem(SetupWizardResources.SettingUpDatabaseText)
      progress.AddAction(pDatabase)
      Dim pSecurity = New ProgressItem(SetupWizardResources.SettingUpSecurityText)
      ' The security item is listed only when the feature is allowed, matching the later block
      ' that drives it.
      If Me.AllowedFeatures.Security Then
        progress.AddAction(pSecurity)
      End If
      Dim pSharedSettings = New ProgressItem(SetupWizardResources.SavingFileDatabaseSettingsText)
      progress.AddAction(pSharedSettings)
      Dim pConfigure = New ProgressItem(SetupWizardResources.ConfiguringStationText)
      progress.AddAction(pConfigure)
      SetupProgressActions = progress

      ' A database is found or created by name only when none was selected and a non-empty station
      ' name was typed.
      If SelectedDatabase Is Nothing AndAlso StationDatabaseName > "" Then

        ' The station name is sanitised as a filename and all its spaces are removed. A name that
        ' this leaves blank is rejected next.
        Dim sDatabaseName = SanitiseFilename(Me.StationDatabaseName, "").Replace(" ", "").Trim()

        If String.IsNullOrWhiteSpace(sDatabaseName) Then
          MessageBox.Show(SetupWizardResources.MustEnterSomeValidLettersForYourStationNameText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
          ExitMethod2(DebugMode.Setup, "no database", METHOD_NAME)
          Return False
        End If

        ' The comparison ignores case, so any casing of this reserved name is refused.
        If sDatabaseName.Equals("DirectorySQL", StringComparison.InvariantCultureIgnoreCase) Then
          MessageBox.Show(String.Format(SetupWizardResources.CannotUseNameValueAsItIsReservedText, StationDatabaseName), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
          ExitMethod2(DebugMode.Setup, "reserved name database", METHOD_NAME)
          Return False
        End If

        ' A returned connection is taken to mean the database already exists, and that stage is
        ' marked done. Nothing leads to creating it. Using disposes the connection either way.
        Using sqlConnection As SqlConnection = Await SQLConnectionSettings.GetDatabaseConnectionAsync(sDatabaseName, True)
          If sqlConnection IsNot Nothing Then

            pDatabase.Progress = 100
            pDatabase.Success = ProgressItem.SuccessEnum.Succeeded

          Else

            pDatabase.Caption = SetupWizardResources.CreatingStationDatabaseText

            pDatabase.Progress = 20

            ' The fake progress runs unawaited and moves pDatabase toward 80 while creation
            ' blocks, until the token is cancelled in Finally.
            Dim fakeCancellationTokenSource = New CancellationTokenSource
            MediaEngineCoreMethods.DoFakeProgressAsync(pDatabase, 80, fakeCancellationTokenSource.Token)

            Try

              ' CreateDatabase runs on a thread-pool thread, so the window stays responsive. Its
              ' result both decides the outcome and sets bNewDatabase.
              If Not Await Task.Run(Async Function()
                                      bNewDatabase = _MyriadDatabase.CreateDatabase(sDatabaseName, Me.SQLConnectionSettings.ConnectionString, True)
                                      Return bNewDatabase
                                    End Function) Then
                ExitMethod2(DebugMode.Setup, "failed to create Database", METHOD_NAME)
                pDatabase.Success = ProgressItem.SuccessEnum.Failed
                Return False
              End If

              pDatabase.Progress = 100
              pDatabase.Success = ProgressItem.SuccessEnum.Succeeded

            Catch ex As Exception

              pDatabase.Success = ProgressItem.SuccessEnum.Failed

              ReportError(SetupWizardResources.CreatingTheNewDatabaseErrorText, ex, False)
              ExitMethod2(DebugMode.Setup, "failed to create Database", METHOD_NAME)
              Return False

            Finally
              ' Cancelling in Finally stops the fake progress on success, on failure and on
              ' exception alike.
              fakeCancellationTokenSource.Cancel()
            End Try

          End If
        End Using

        ' The named database, new or found, is the one set up from here on.
        SelectedDatabase = New DatabaseDescription With {.Description = sDatabaseName, .DBName = sDatabaseName, .DBConnect = SQLConnectionSettings.ConnectionString, .DatabaseType = DatabaseDescription.DatabaseTypeEnum.MyriadDatabase}

      End If

      ' Setup stops here unless a database was selected or named.
      If Me.SelectedDatabase Is Nothing Then
        pDatabase.Success = ProgressItem.SuccessEnum.Failed
        MessageBox.Show(SetupWizardResources.YouHaveNotSelectedADatabaseText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
        ExitMethod2(DebugMode.Setup, "no database", METHOD_NAME)
        Return False
      End If

      ' This point is also reached when an existing database was selected, so the database item is
      ' marked done here as well.
      pDatabase.Progress = 100
      pDatabase.Success = ProgressItem.SuccessEnum.Succeeded

      If Me.AllowedFeatures.Security Then

        Dim fakeCancellationTokenSource = New CancellationTokenSource
        ' A new DirectoryDatabase is built for the current profile and given settings made from
        ' the wizard's connection string before the directory database is opened.
        Dim directoryInfo = New ProductInfo("SetupWizard", "SETUP", "Myriad Playout v6", 10105)
        _DirectoryDatabase = New DirectoryDatabase(directoryInfo)

        With _DirectoryDatabase

          .LoadProfile(sProfileName, True)

          ' If you can validate the SQL connection string in another way, then you should not change it here!

          .SqlConnectionSettings = New SqlConnectionSettings(Me.SQLConnectionSettings.ConnectionString)

          pSecurity.Progress = 10

          MediaEngineCoreMethods.DoFakeProgressAsync(pSecurity, 90, fakeCancellationTokenSource.Token)

          Try
            ' The open runs on a background thread. A False result or an exception both fail the
            ' security stage and return without reporting an error.
            If Not Await Task.Run(Function() .OpenDatabase(DirectorySQLDatabaseName)) Then
              pSecurity.Success = ProgressItem.SuccessEnum.Failed
              ExitMethod2(DebugMode.Setup, "directory failure", METHOD_NAME)
              Return False
            End If
          Catch ex As Exception
            pSecurity.Success = ProgressItem.SuccessEnum.Failed
            ExitMethod2(DebugMode.Setup, "directory failure", METHOD_NAME)
            Return False
          Finally
            fakeCancellationTokenSource.Cancel()
          End Try

        End With

        pSecurity.Success = ProgressItem.SuccessEnum.Succeeded

        pSecurity.Progress = 100

      End If

      Dim sharedSettings = New SharedSettings() ' this loads current values - important if we want to save MyriadNet data

      With sharedSettings

        ' Loads with an empty set of reporting flags.
        .LoadProfile(sProfileName, False, CType(0, SharedSettings.LoadProfileReportingLevelFlags))

        With .FileLocations
          .Data = Me.DataLocation
          pSharedSettings.Progress = 25

          .SqlConnectionSettings.ConnectionString = Me.SQLConnectionSettings.ConnectionString
          ' The copied connection string is validated before the profile is saved.
          .SqlConnectionSettings.ValidateConnectionString()
          pSharedSettings.Progress = 50
        End With

        If Not .SaveProfile Then
          pSharedSettings.Success = ProgressItem.SuccessEnum.Failed
          MessageBox.Show(SetupWizardResources.FileAndDatabaseLocationsCouldNotBeSavedErrorText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
          ExitMethod2(DebugMode.Setup, "failed to save Shared Settings", METHOD_NAME)
          Return False
        End If

        ' Results 0 and 1 end setup with False, and any other result lets it continue.
        Select Case .ValidateSettings(CType(&HFFFF, SharedSettings.LoadProfileReportingLevelFlags), True)
          Case 0, 1
            ExitMethod2(DebugMode.Setup, "failed to save Validate Settings", METHOD_NAME)
            Return False
        End Select

        pSharedSettings.Progress = 100

        pSharedSettings.Success = ProgressItem.SuccessEnum.Succeeded

      End With

      ' _MyriadDatabase is replaced with one built on the just-saved file locations, so the open
      ' below uses the new data location.
      _MyriadDatabase = New MyriadDatabase(Nothing, sharedSettings.FileLocations, Nothing)

      ' Station details are written only into a database created in this run; an existing database
      ' keeps its own.
      If bNewDatabase Then

        Dim cts As New CancellationTokenSource

        MediaEngineCoreMethods.DoFakeProgressAsync(pConfigure, 80, cts.Token)

        With _MyriadDatabase

          ' If the open or the station read fails, this block is skipped, and setup still reports
          ' success.
          If Await .OpenDatabaseAsync(SelectedDatabase.DBName, Me.SQLConnectionSettings.ConnectionString, New OpenDatabaseParams(True, False) With {.BypassScheduleDefaultCreation = True}) Then

            ' Station 0 is read here, and its logo filename is fetched below.
            Dim stationInfo = Await .ReadStationInfoAsync(0, False)
            If stationInfo IsNot Nothing Then

              ' get the values from the code that was hopefully easier to add.
              stationInfo.StationName = Me.StationDatabaseName
              stationInfo.CallSign = Me.StationCallSign
              stationInfo.Tagline = Me.StationTagLine
              stationInfo.BRApiKey = Me.BRAPIKey

              .WriteStationInfo(stationInfo)

              If Not String.IsNullOrWhiteSpace(StationLogoUri) Then

                ' The logo's folder is created first so the download has somewhere to write. A
                ' download error is reported but does not fail setup.
                Dim stationLogoFilenameAndPath As String = _MyriadDatabase.GetStationLogoFilename(0)
                GaldeLio.Common6.SharedMethods.CreateDirectory(Path.GetDirectoryName(stationLogoFilenameAndPath), False)

                Try
                  DownloadBDotRLogo(stationLogoFilenameAndPath)
                Catch ex As Exception
                  ReportError(SetupWizardResources.DownloadingStationLogoFromBroadcastDotRadioErrorText, ex, False)
                End Try

              End If

            End If

          End If

        End With

        cts.Cancel()

      End If

      ' The configure stage is marked complete whether or not station details were written.
      pConfigure.Progress = 100
      pConfigure.Success = ProgressItem.SuccessEnum.Succeeded

      ' Delays the return by 750 ms while every progress item shows complete.
      Await Task.Delay(750)

    Catch ex As Exception
      ' Any exception not handled inside a stage is reported under the general setup heading and
      ' ends setup with False.
      ReportError(DatabaseResources.SettingUpMyriadText, ex, False)
      ExitMethod2(DebugMode.Setup, "failed with unhandled exception", METHOD_NAME)
      Return False

    Finally
      ' Runs on every exit, so a database created before a later failure is still flagged as new.
      IsNewDatabase = bNewDatabase
    End Try

    setupStopwatch.Stop()
    _SetupDuration = setupStopwatch.Elapsed

    Return True

  End Function

End Class
