Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.Validation
Imports GaldeLio.Common6.UI

Partial Friend Class SetupWizard
    Inherits Window

#Region "Install LocalDB"
    ''' <summary>
    ''' Makes sure Microsoft LocalDB is installed, then confirms it can be reached. The MSI is
    ''' downloaded into a shared installer folder only if it is not already there, run silently with
    ''' msiexec, and the connection is then tested. Each stage adds an action to _Progress and marks
    ''' it Success or Error, and the download and install times go to _WindowMetrics. Every failure
    ''' reports the problem, pairs EnterMethod2 with ExitMethod2 and returns False. True is returned
    ''' only after the connection test passes, and the quick-setup type is recorded first.
    ''' </summary>
    Private Async Function InstallLocalDbAsync() As Task(Of Boolean)
        EnterMethod2(DebugMode.Setup, "")

        ' CommonApplicationData is shared by all users, so an installer downloaded in an earlier
        ' run is found here and reused.
        Dim sTempDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\GaldeLio\Installers"
        SharedMethods.CreateDirectory(sTempDir, False)
        Dim InstallerPath As String = IO.Path.Combine(sTempDir, "SQLLocalDB.msi")

        ' Both duration metrics carry this tag, so timings from 32-bit and 64-bit systems can be
        ' told apart.
        Dim Metric_Props As New Dictionary(Of String, String) From {{"EnvironmentType", If(Environment.Is64BitOperatingSystem, "64bit", "32bit")}}
        If Not CheckFileExists(InstallerPath) Then
            'Download it from our server because Microsoft isn't doing us any favours at present

            _Progress.AddAction(MyriadDatabaseCore6.My.Resources.SetupWizardResources.DownloadingLocalDBInstallerText)
            Dim downloadWatch = Stopwatch.StartNew()
            _WebClient = New Net.WebClient
            Dim DownloadURL As String = ""
            ' The download source depends on the operating system's bitness, not on the bitness of
            ' this process.
            If Environment.Is64BitOperatingSystem Then
                DownloadURL = "https://downloads.example/SQLLocDB16"
            Else
                DownloadURL = "https://downloads.example/SQLLocDB12"
            End If

            Try
                ' On a failed download the catch below returns before any stopwatch result is
                ' recorded, so the metric holds only completed downloads.
                Await _WebClient.DownloadFileTaskAsync(New Uri(DownloadURL), InstallerPath)
            Catch ex As Exception
                ReportError(MyriadDatabaseCore6.My.Resources.SetupWizardResources.DownloadingTheInstallerErrorText, ex, False)
                ExitMethod2(DebugMode.Setup, "Failed to download LocalDB Installer")
                Return False
            End Try
            downloadWatch.Stop()
            _WindowMetrics.TrackMetric("LocalDBDownloadDuration", downloadWatch.ElapsedMilliseconds, Metric_Props)
            _Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
        End If
        _Progress.AddAction(MyriadDatabaseCore6.My.Resources.SetupWizardResources.InstallingLocaldbEngineText)
        Dim InstallWatch = Stopwatch.StartNew()
        Try
            Using LocalDBInstallProcess As New Process
            LocalDBInstallProcess.StartInfo.FileName = "msiexec.exe"
            ' /passive shows only a progress bar and asks no questions, and the license property
            ' accepts the terms so the install runs unattended; the quotes protect paths that
            ' contain spaces.
            LocalDBInstallProcess.StartInfo.Arguments = "/passive /i """ & InstallerPath & """ IACCEPTSQLLOCALDBLICENSETERMS=YES"
            If LocalDBInstallProcess.Start() Then
                LocalDBInstallProcess.WaitForExit()
                ' Any non-zero msiexec exit code is treated as failure, and the code is appended
                ' to the warning shown to the user.
                If LocalDBInstallProcess.ExitCode = 0 Then
                    _Progress.CurrentActionProgress = 100
                    _Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                Else
                    _Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Error
                    HelperWpf.TopMostMessageBox.Show(MyriadDatabaseCore6.My.Resources.SetupWizardResources.MicrosoftLocaldbCouldNotBeInstalledInstallerReturnedErrorCodeText & LocalDBInstallProcess.ExitCode, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    ExitMethod2(DebugMode.Setup, "LocalDB Installation failed")
                    Return False
                End If
            End If
            End Using
        Catch ex As Exception
            _Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Error
            ReportError(MyriadDatabaseCore6.My.Resources.SetupWizardResources.InstallingLocaldbEngineText, ex, False)
            ExitMethod2(DebugMode.Setup, "LocalDB Installation failed")
            Return False
        End Try
        InstallWatch.Stop()
        _WindowMetrics.TrackMetric("LocalDBInstallDuration", InstallWatch.ElapsedMilliseconds, Metric_Props)

        Dim bSuccess As Boolean = False
        _Progress.AddAction(MyriadDatabaseCore6.My.Resources.SetupWizardResources.CheckingLocalDBEngineInstalledOKText)
        ' Even after a clean install, LocalDB is confirmed only by a real connection test against
        ' the action just added.
        bSuccess = Await TestDBConnectionWithProgressAsync(_Progress.Actions.LastOrDefault, 10, False)
        _Progress.CurrentActionProgress = 100
        _Progress.CurrentActionSuccess = IIf(bSuccess, ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Error)
        If Not bSuccess Then
            ExitMethod2(DebugMode.Setup, "LocalDB still not found")
            Return False
        End If
        ' Later setup steps use this to treat the database as an existing LocalDB instance rather
        ' than installing it again.
        QuickSetupDatabaseType = QuickSetupDatabaseTypeEnum.ExistingLocalDBInstance
        ExitMethod2(DebugMode.Setup, "Success")
        Return True
    End Function
#End Region

End Class
