' Keeps the local sync cache table in line with the configured media sync groups and handles
' provider shutdown. Shutdown marks the provider as stopping, stops the initialised sync items and
' cancels the shared token source before reporting stopped. Cache cleanup gathers the media ids
' from every sync group, then deletes cache rows whose id no group still holds. Reading gathers
' each group's modified media into one list ordered by id, with no repeated ids.
Imports System.Data.SQLite
Imports GaldeLio.Common6
Imports GaldeLio.Common6.AudioStationDataStructures
Imports GaldeLio.Common6.AudioStationDataStructures.Legacy
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.MyriadSyncCore6.ObjectRelationalMapping
Imports GaldeLio.Localisation.My
Imports GaldeLio.Localisation.Resources
Imports GaldeLio.MyriadDatabaseCore6.ObjectRelationalMapping
Imports System.Windows.Controls
Imports System.Collections.Generic
Imports GaldeLio.MyriadSyncCore6.ObjectRelationalMapping.MediaXfer6Web
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadPlayoutCore6.ObjectRelationalMapping
Imports GaldeLio.Common6.GeneralHelper

Partial Public MustInherit Class SyncProviderBase

#Region "Async Public Methods"

    Public Overridable Async Function ShutdownAsync() As Task
        ' Awaiting an already completed task means the method body runs synchronously on the
        ' caller's thread.
        Await Task.CompletedTask

        Me.Status = SyncProviderStatusEnum.Stopping
        Me._isRunning = False

        For Each syncItem In Me.Settings.MediaSyncItems
            ' Only items that are already initialised are stopped; the rest are skipped.
            If syncItem.IsInitialised = True Then
                syncItem.Stop()

            End If
        Next

        Try
            If Me._cts IsNot Nothing Then
                ' Cancelling the shared token source signals any work that observes it; errors
                ' here are ignored so that the status still reaches Stopped.
                Me._cts.Cancel()

            End If

        Catch ex As Exception
            'Don't care about exceptions at this point

        End Try

        Me.Status = SyncProviderStatusEnum.Stopped

    End Function

    ''' <summary>
    ''' Use this to set MeshGUID property BEFORE running the sync process
    ''' </summary>
    Public Overridable Async Function ReadMeshGuidAsync() As Task
        ' The base version does no work and completes at once.
        Await Task.CompletedTask

    End Function

    Protected Async Function DeleteDbRowsFromSyncGroups(conn As SQLiteConnection) As Task

        Dim allItemIdsToRetain As New List(Of Integer)
        Dim itemsToDelete As New List(Of Integer)

        For Each mrSyncItem As MediaSyncGroupMediaRange In Me.Settings.MediaSyncItems
            allItemIdsToRetain.AddRange(Await mrSyncItem.GetMediaIdsAsync())
        Next

        ' Ids shared by several groups are reduced to one entry. With no sync groups the list
        ' stays empty, so every cached row is marked for deletion.
        allItemIdsToRetain = allItemIdsToRetain.Distinct.ToList

        Using insertCommand As SQLiteCommand = conn.CreateCommand

            'find media in cache not in syncgroup
            insertCommand.CommandText = $"SELECT MediaId FROM {Me.SyncDBTableName}"

            ' All ids are collected first and deleted only after this reader is closed, so the
            ' table is not changed while it is being read.
            Using reader As Common.DbDataReader = Await insertCommand.ExecuteReaderAsync
                While Await reader.ReadAsync

                    If allItemIdsToRetain.Contains(reader("MediaId")) = True Then
                    Else
                        itemsToDelete.Add(reader("MediaId"))
                    End If
                End While
            End Using
        End Using

        Dim batches As List(Of List(Of Integer)) = itemsToDelete.ToBatches(20)
        If batches.Count > 0 Then

            Using deleteCommand As SQLiteCommand = conn.CreateCommand

                For Each item In batches
                    If item.Count > 0 Then
                        ' Invariant formatting keeps the ids as plain digits. For example, a batch
                        ' of 4, 17 and 22 becomes "4,17,22", giving IN (4,17,22).
                        Dim XferIdsToDeleteInStr As String = Join(item.Select(Function(i) ToInvariantString(i)).ToArray, ",")

                        deleteCommand.CommandText = $"DELETE FROM {Me.SyncDBTableName} WHERE MediaId IN ({XferIdsToDeleteInStr})"

                        Await deleteCommand.ExecuteNonQueryAsync
                        ' Resets the command so the same object can run the next batch's text.
                        deleteCommand.Reset()
                    End If
                Next
            End Using
        End If

    End Function

    ''' <summary>
    ''' Reads all modified media from all sync groups
    ''' </summary>
    Public Overridable Async Function ReadLocalModifiedMediaAsync(useLastSyncDate As Boolean) As Task(Of List(Of MediaItemModifiedInfo))
        Me.CurrentProgress.CurrentActionCaption = Global.GaldeLio.MyriadPlayoutLocalSync6.My.Resources.DatabaseResources.ReadingLocalMediaEllipsisText

        Dim allMedia As New List(Of MediaItemModifiedInfo)

        For Each mrSyncItem As MediaSyncGroupMediaRange In Me.Settings.MediaSyncItems
            allMedia.AddRange(Await mrSyncItem.GetMediaItemsAsync(useLastSyncDate))
        Next

        Dim dict As New Dictionary(Of Integer, MediaItemModifiedInfo)

        For Each allMediaItem In allMedia
            ' The first item found for each MediaId is kept. For example, groups returning ids 5,3
            ' and 3,9 give 3 (from the first group), 5 and 9 after the sort.
            If dict.ContainsKey(allMediaItem.MediaId) = False Then
                dict.Add(allMediaItem.MediaId, allMediaItem)
            End If
        Next

        Return (From kvp In dict.OrderBy(Function(kvp) kvp.Key) Select kvp.Value).ToList

    End Function

#End Region


End Class
