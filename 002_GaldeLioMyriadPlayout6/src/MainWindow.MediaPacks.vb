Imports System.IO
Imports System.IO.Compression
Imports GaldeLio.MyriadDatabaseCore6

Partial Class MainWindow
    ''' <summary>
    ''' The demo media pack comes from the maker's download service, which is not reachable from
    ''' here: the result says so and nothing is imported.
    ''' </summary>
    Private Function ObtainAndImportDemoMediaPackAsync(progress As ProgressClass) As Task(Of ObjectResult(Of List(Of MyriadMedia.ImportMediaFileResult)))
        Return Task.FromResult(New ObjectResult(Of List(Of MyriadMedia.ImportMediaFileResult))(Nothing, My.Resources.PlayoutStringResources.NoRemoteServiceIsAvailableText))
    End Function

    ''' <summary>
    ''' Unpacks the media pack files (zip) into the folder, then imports every file they hold into
    ''' the first open station's database as new media items, one progress item for each step.
    ''' </summary>
    Private Async Function ImportMediaPackAsync(files As String(), extractedFolderPath As String, unpackItem As ProgressItem, importItem As ProgressItem) As Task(Of ObjectResult(Of List(Of MyriadMedia.ImportMediaFileResult)))
        Dim app = My.Application
        If app?.MyriadDatabase Is Nothing Then Return New ObjectResult(Of List(Of MyriadMedia.ImportMediaFileResult))(Nothing, My.Resources.DatabaseResources.ImportMediaPackText)
        Try
            For Each file In files
                ZipFile.ExtractToDirectory(file, Path.Combine(extractedFolderPath, Path.GetFileNameWithoutExtension(file)))
            Next
            unpackItem.Progress = 100
            unpackItem.Success = ProgressItem.SuccessEnum.Success
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is UnauthorizedAccessException
            unpackItem.Success = ProgressItem.SuccessEnum.Failed
            Return New ObjectResult(Of List(Of MyriadMedia.ImportMediaFileResult))(ex.Message, ex)
        End Try
        Dim importer As New MyriadDatabaseCore6.MediaImportWizard.MediaImporter(app.MyriadDatabase, app.SharedSettings.ProfileName, app.MyriadDatabase.Stations(Math.Max(app.GetFirstActiveStationId, 0)), app.CurrentUser, False)
        Await importer.InitialiseAsync()
        Dim packFiles = Directory.GetFiles(extractedFolderPath, "*", SearchOption.AllDirectories)
        Dim results As New List(Of MyriadMedia.ImportMediaFileResult)
        For Each packFile In packFiles
            results.Add(Await importer.ImportFileAsync(packFile))
            importItem.Progress = 100 * results.Count / packFiles.Length
        Next
        importItem.Success = If(results.All(Function(r) r.Success), ProgressItem.SuccessEnum.Success, ProgressItem.SuccessEnum.Failed)
        Return New ObjectResult(Of List(Of MyriadMedia.ImportMediaFileResult))(results)
    End Function
End Class
