Imports System.Threading
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports System.Data.SQLite
Imports GaldeLio.MyriadDatabaseCore6.Notifications

Partial Public MustInherit Class SyncProviderBase

    ''' <summary>
    ''' Initialised any newly added and modified sync-groups, storing the updated info to 
    ''' the changed items table.
    ''' </summary>
    ''' <returns></returns>
    Friend Overridable Async Function AddModifiedGroupAsync(ByVal item As MediaSyncGroupBase) As Task
        ' Any other status returns before change tracking is reset or the change flag is set.
        If Status <> SyncProviderStatusEnum.ApplyChanges Then Return
        If item Is Nothing Then Return
        ___BRDebug.EnterMethod2(___BRDebug.DebugMode, String.Format("Sync Group: {0} has detected changes", item.Description))
        Try
            'copy any modified items to the change tracking table
            Dim modifiedItems = Await item.GetMediaItemsAsync(True)
            ' One connection is shared by all modified items, which are written one at a time
            ' in order.
            Using conn As SQLiteConnection = Await SyncAppContext.Current.SyncEngine.SyncDatabase.OpenConnectionAsync
                For Each modifiedItem In modifiedItems
                    Await UpdateDbModifiedMedia(modifiedItem, conn)
                Next
            End Using
        Catch ex As Exception
            ' Errors are logged and the method returns, so tracking is not reset and the change
            ' flag is not set when some items were not stored.
            ___BRDebug.AppendException2(ex)
            ___BRDebug.ExitMethod2(DebugMode.Exception, "")
            Return
        End Try

        'reset change tracking
        item.Initialise(Me)

        'flag that there are changes to sync
        Interlocked.Exchange(_changeFlag, 1)
        ___BRDebug.ExitMethod2(DebugMode.Exception, "")
    End Function

    ''' <summary>
    ''' Exports the transport file of a media item
    ''' </summary>
    ''' <param name="filename">File destination path.</param>
    ''' <returns></returns>
    Public Overridable Async Function CreateTransportFileAsync(mediaId As Integer, filename As String) As Task(Of Boolean)
        'create transfer file
        Await Task.Yield()
        Dim params = New MyriadMedia.ExportTransportFileParams With {.CompressionLevel = IO.Compression.CompressionLevel.NoCompression}
        params.Progress = CurrentProgress
        Return Await SyncAppContext.Current.SyncEngine.MyriadDatabase.Media.ExportTransportFileAsync(mediaId, filename, params, True)
    End Function

    ''' <summary>
    ''' The base reports success without transferring anything.
    ''' </summary>
    Protected Overridable Async Function DownloadAsync(row As MediaTransportFile) As Task(Of Boolean)
        'for derived use
        Await Task.CompletedTask
        Return True
    End Function

    ''' <summary>
    ''' The base reports success without transferring anything.
    ''' </summary>
    Protected Overridable Async Function UploadAsync(row As MediaTransportFile) As Task(Of Boolean)
        'for derived use
        Await Task.CompletedTask
        Return True
    End Function

    Protected Overridable Async Function SendNotificationAsync(notifyType As NotificationTypeEnum, params As NotificationParams) As Task
        ___BRDebug.EnterMethod2(DebugMode.Exception, String.Format("{0} : {1}", params.Title, params.SimpleText))
        Dim result = Await SyncAppContext.Current.SyncEngine.MyriadDatabase.NotificationManager.SendNotificationAsync(notifyType, Nothing, params)
        ' In Visual Basic, comparing with "" treats Nothing as empty, so only a non-empty
        ' message counts as a failure.
        If result.FailOrExceptionMessage > "" Then
            ' A failed notification is only logged and never raised to the caller.
            ___BRDebug.Append2(DebugMode.Exception, String.Format("Could not send notification ({0}):{1}", params.Title, result.FailOrExceptionMessage))
        End If
        ___BRDebug.ExitMethod2(DebugMode.Exception, "")
    End Function

    ''' <summary>
    ''' The base performs no check.
    ''' </summary>
    Protected Overridable Async Function CheckCloudFolderExistsAsync() As Task
        'for derived use
        Await Task.CompletedTask
    End Function

End Class
