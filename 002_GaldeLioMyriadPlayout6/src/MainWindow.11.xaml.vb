' Holds the main window's handlers for a user-requested update check, installing the demo media
' pack, importing a chosen media pack zip, and restarting the X-keys connection. Both import paths
' follow one sequence: request a docked multi-line progress bar, display it, run the import on a
' background thread while timing it, record the duration metric, report failure or count successes
' and broadcast a bulk-import notification, then release the bar. The file import also unpacks
' into a temporary folder, which it deletes before releasing the bar.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Data.Entity
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Microsoft.Win32
Imports GaldeLio.Common6
Imports GaldeLio.Common6.AuditLogs
Imports GaldeLio.Common6.DataAccess
Imports GaldeLio.Common6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Elements
Imports GaldeLio.MyriadDatabaseCore6.Elements.Histories
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.RibbonView
Imports Telerik.Windows.Data
Imports ListBox = System.Windows.Controls.ListBox

Partial Class MainWindow
    Inherits System.Windows.Window

    Private Async Sub CheckForUpdatesAsync()
        ' Logs the action name before asking the update handler to check.
        WindowWatcher.TrackEvent(NameOf(CheckForUpdatesAsync))
        Await My.Application.SparkleHandler.CheckForUpdatesAtUserRequest(False)
    End Sub

    ''' <summary>
    ''' Declared Async Sub so it can await the background import without blocking the UI; No is the
    ''' default button, so pressing Enter declines.
    ''' </summary>
    Private Async Sub DownloadDemoPackAsync()
        ' Ask user if they want to download/install the Demo pack...
        If MessageBox.Show(PlayoutStringResources.DownloadAndInstallDemoMediaPackPromptText, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Return

        Dim downloadProgress = My.Application.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
        downloadProgress.MultiLineCaption = PlayoutStringResources.DownloadingAndInstallingDemoPackText
        My.Application.DisplayDockedProgressBar(Me, downloadProgress)
        Dim durationTimer = Stopwatch.StartNew
        ' Task.Run unwraps the inner task, so result is the finished import result; the progress
        ' object is handed in so the background work can update the bar.
        Dim result = Await Task.Run(Function() ObtainAndImportDemoMediaPackAsync(downloadProgress))
        durationTimer.Stop()
        My.Application.AppMetrics.TrackMetric("DownloadDemoPackDuration", durationTimer.ElapsedMilliseconds, Nothing)
        If result IsNot Nothing Then
            ' VB string comparison treats Nothing as empty, so both a null and an empty message
            ' fall through to the success branch.
            If result?.FailOrExceptionMessage > "" Then
                MessageBox.Show($"{result.FailOrExceptionMessage}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                ' Only successful items are counted; the value goes into a Double dictionary
                ' because the metrics event takes Double measurements.
                Dim successCount = result.Result.
                Where(Function(f) f.Success).Count
                Dim dict As New Dictionary(Of String, Double)
                dict("successCount") = successCount
                My.Application.AppMetrics.TrackEvent("DownloadDemoPack", Nothing, dict)
                ' The notification carries the full result list, failures included, tagged as
                ' coming from the database.
                Dim notification = New EventNotificationStructure(EventNotificationStructure.SourceEnum.Database,
                            New BulkItemsImportedNotificationMessage(result.Result))
                My.Application.EventNotifier.SendNotification(notification)
            End If
        End If
        ' Released only after any message box is dismissed, so the bar stays visible until the
        ' user has seen the outcome.
        My.Application.ReleaseDockedProgressBar(Me, downloadProgress)
    End Sub

    Private Async Sub ImportMediaPackMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles ImportMediaPackMenuItem.Click

        ' First allow user to pick a media pack file to import...
        Dim ofd = New OpenFileDialog
        With ofd
            .Filter = "Media Pack Files|*.zip"
            .FilterIndex = 0
            .Title = "Select a Media Pack to import:"
            .CheckFileExists = True
            .Multiselect = False
            .DefaultExt = "zip"
            .FileName = ""
        End With
        ' ShowDialog returns a nullable Boolean; cancelling, or a Nothing result, makes this
        ' comparison not True and ends the handler.
        If Not ofd.ShowDialog = True Then Return
        If ofd.FileNames Is Nothing Then Return
        ' Blank names are discarded; with Multiselect off this leaves at most one file.
        Dim ImportFiles As String() = ofd.FileNames.Where(Function(f) Not String.IsNullOrWhiteSpace(f)).ToArray
        If ImportFiles.Length <= 0 Then Return

        Dim progress = My.Application.RequestDockedProgressBar(Me, IAppCallback.RequestProgressBarStyleEnum.MultiLine)
        ' Caption shows the first file's name without extension, e.g. "C:\Packs\Jazz.zip" gives
        ' "Jazz".
        progress.MultiLineCaption = String.Format(PlayoutStringResources.InstallingMediaPackValueText, Path.GetFileNameWithoutExtension(ImportFiles.FirstOrDefault))

        My.Application.DisplayDockedProgressBar(Me, progress)

        ' The timestamp uses hyphens instead of colons so it is a valid folder name; two imports
        ' started in the same second would share this folder.
        Dim ExtractedFolderPath = Path.Combine(Path.GetTempPath, "MyriadMediaPack", DateTime.UtcNow.ToString("yyyy-MM-dd HH-mm-ss"))

        ' Both stage items are registered before the background work starts, so the import can
        ' mark progress on each stage separately.
        Dim progressCheckAndUnpackItem = New ProgressItem(DatabaseResources.CheckUnpackMediaPackText)
        progress.AddAction(progressCheckAndUnpackItem)
        Dim progressImportItem = New ProgressItem(DatabaseResources.ImportMediaPackText)
        progress.AddAction(progressImportItem)

        Dim durationTimer = Stopwatch.StartNew
        Dim result = Await Task.Run(Function() ImportMediaPackAsync(ImportFiles, ExtractedFolderPath, progressCheckAndUnpackItem, progressImportItem))
        durationTimer.Stop()
        My.Application.AppMetrics.TrackMetric("ImportMediaPackDuration", durationTimer.ElapsedMilliseconds, Nothing)
        If result IsNot Nothing Then
            If result?.FailOrExceptionMessage > "" Then
                MessageBox.Show($"{result.FailOrExceptionMessage}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                Dim successCount = result.Result.
                Where(Function(f) f.Success).Count
                Dim dict As New Dictionary(Of String, Double)
                dict("successCount") = successCount
                My.Application.AppMetrics.TrackEvent("ImportMediaPack", Nothing, dict)
                Dim notification = New EventNotificationStructure(EventNotificationStructure.SourceEnum.Database,
                            New BulkItemsImportedNotificationMessage(result.Result))
                My.Application.EventNotifier.SendNotification(notification)
            End If
        End If

        ' Tidy up unpacked files...
        If Directory.Exists(ExtractedFolderPath) Then
            Try
                ' Deletes the unpacked tree recursively; the fallback non-recursive delete only
                ' succeeds on an empty folder, and its errors are swallowed so cleanup never stops
                ' the bar being released.
                My.Computer.FileSystem.DeleteDirectory(ExtractedFolderPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
                Try : Directory.Delete(ExtractedFolderPath) : Catch : End Try
            End Try
        End If

        My.Application.ReleaseDockedProgressBar(Me, progress)

    End Sub

    Private Async Sub RestartXkeysConnectionMenuItem_Click(sender As Object, e As RadRoutedEventArgs) Handles RestartXkeysConnectionMenuItem.Click
        ' The prompt appears only when an X-keys manager exists; any answer other than No goes
        ' ahead.
        If My.Application.XKeysManager IsNot Nothing AndAlso MessageBox.Show(PlayoutStringResources.AreYouSureYouWantToRestartConnectionToAnyXKeysDevicesQuestionText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.No Then
            ' The Boolean returned by the restart decides between the information and warning
            ' messages.
            If Await My.Application.XKeysManager.RestartManagerAsync(My.Application.HardwareManager) Then
                MessageBox.Show(PlayoutStringResources.XKeysConnectionHasBeenRestartedSomeIlluminatedKeysMayNotLightUpUntilTheyAreNextUsedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show(PlayoutStringResources.XKeysConnectionCouldNotBeRestartedText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        End If
    End Sub

End Class
