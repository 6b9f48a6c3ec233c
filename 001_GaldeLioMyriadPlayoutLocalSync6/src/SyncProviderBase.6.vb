Imports System.Data.SQLite
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.MyriadSyncCore6

Partial Public MustInherit Class SyncProviderBase
    Implements IDisposable
    Implements INotifyPropertyChanged
    
    Protected Async Function UpdateDbDeletedMedia(deleted As MediaItemDeletedInfo, conn As SQLiteConnection) As Task

        'Update the datbase for the item that has been deleted in the cloud
        Dim dbItem As MediaTransportFile = Nothing
        For Each kvp As KeyValuePair(Of Integer, MediaTransportFile) In _cloudDbRows
            If kvp.Key = deleted.MediaId Then
                dbItem = kvp.Value
                Exit For
            End If
       
        Next

        ' When the cloud deletes an item that has no cached row, a new row is created and cached,
        ' so the deletion is still stored and the item stays excluded from upload.
        If dbItem Is Nothing Then
            dbItem = New MediaTransportFile(deleted.MediaId)
            Me._cloudDbRows.TryAdd(deleted.MediaId, dbItem)
        End If

        dbItem.LocalDeletedUtc = ModGeneral.RoundUpToSecond(deleted.DeletedDateUtc)
        dbItem.LocalModifiedUtc = Nothing

        dbItem.LocalExists = False

        ' Prepare to set exclude AUTO Sync Flag (MyriadFile.SyncState = 999) So avoid transferring it up in next cycle
        dbItem.State = CType(999, SyncDbRowStateEnum)

        ' Only this one row is written, using the connection the caller supplies.
        Await WriteDbRowsAsync({dbItem}, conn)


    End Function


    ''' <summary>
    ''' Checks sync starting conditions and performs any preliminary actions
    ''' </summary>
    ''' <returns></returns>
    Protected Overridable Async Function PreSyncStateCheckAsync() As Task

        'Check whether internet (other than local lan) exists
        CheckNetworkIsAvailable()

        CheckHasRequiredLocalStorage()

        Await CheckLocalMyriadIsAvailableAsync()


    End Function
End Class
