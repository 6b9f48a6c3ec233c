Imports GaldeLio.Common6
Imports GaldeLio.MyriadPlayoutCore6.LocalSync
Imports GaldeLio.MyriadSyncCore6
Imports BR.Runtime.Debug.Consoles
Imports System.IO
Imports System.Data.SQLite
Imports GaldeLio.MyriadCore6
Imports GaldeLio.Multimedia6

''' <summary>
''' Exposes sync control to SignalR clients as a hub, where every call acts on the shared engine at
''' SyncAppContext.Current.SyncEngine. The calls toggle the provider's enabled flag, restart the
''' engine with reloaded settings, or start an immediate sync of one media id. Invalidation
''' registers the id with the provider and cancels a running check or marks a recheck. It then
''' renames and tries to delete the cached file, resets the item to Pending in the SQLite sync
''' database, and unregisters the id.
''' </summary>
Public Class LocalSyncManager
    Inherits Microsoft.AspNet.SignalR.Hub
    Implements ILocalSyncManager

    Public Overrides Function OnDisconnected(stopCalled As Boolean) As Task
        EnterMethod(NameOf(OnDisconnected))
        Return MyBase.OnDisconnected(stopCalled)
    End Function

    Public Overrides Async Function OnConnected() As Task
        EnterMethod(NameOf(OnConnected))
        Await MyBase.OnConnected
    End Function

    Public Async Function EnableSyncing() As Task(Of BooleanResult) Implements ILocalSyncManager.EnableSyncing
        EnterMethod(NameOf(EnableSyncing))

        ' Awaiting an already completed task satisfies the Async signature without yielding, so
        ' the flag change runs before the result is returned.
        Await Task.CompletedTask

        SyncAppContext.Current.SyncEngine.SyncProvider.IsEnabled = True

        Return New BooleanResult(True)
    End Function

    Public Async Function DisableSyncing() As Task(Of BooleanResult) Implements ILocalSyncManager.DisableSyncing
        EnterMethod(NameOf(DisableSyncing))

        Await Task.CompletedTask

        SyncAppContext.Current.SyncEngine.SyncProvider.IsEnabled = False

        Return New BooleanResult(True)
    End Function

    Public Async Function ReloadSettings() As Task(Of BooleanResult) Implements ILocalSyncManager.ReloadSettings
        EnterMethod(NameOf(ReloadSettings))

        Dim _se = SyncAppContext.Current.SyncEngine
        Dim _enableRecentHistory = _se.EnableRecentHistory

        ' Shutdown is awaited before the settings reload, and the restart comes last, so the
        ' engine starts again with the newly loaded settings.
        Await _se.ShutdownAsync()
        Await _se.LoadSettingsAsync(True)
        _se.Startup(False)

        _se = Nothing

        Return New BooleanResult(True)
    End Function

    Public Async Function SyncMediaItemNow(mediaId As Integer) As Task(Of BooleanResult) Implements ILocalSyncManager.SyncMediaItemNow
        Await Task.CompletedTask

        ' A request for the id already being synced reports success without calling SyncItemNow
        ' again; otherwise the result mirrors SyncItemNow.
        If SyncAppContext.Current.SyncEngine.SyncProvider.SyncingMediaId = mediaId Then
            Return New BooleanResult(True)
        End If

        Return New BooleanResult(SyncAppContext.Current.SyncEngine.SyncProvider.SyncItemNow(mediaId))
    End Function

    ''' <summary>
    ''' Forces an item to be invalidated from the cache to then be re-synced
    ''' </summary>
    Public Async Function InvalidateLocalMediaCacheItem(mediaId As Integer) As Task(Of BooleanResult) Implements ILocalSyncManager.InvalidateLocalMediaCacheItem
        ' The guards below return this result as constructed, before Result is set to True.
        Dim _result As New BooleanResult()

        If SyncAppContext.Current.SyncEngine.SyncProvider Is Nothing Then
            Return _result
        End If

        If SyncAppContext.Current.SyncEngine.SyncProvider.ProviderType = SyncProvidersEnum.None Then
            Return _result
        End If

        If SyncAppContext.Current.SyncEngine.MyriadDatabase Is Nothing Then
            Return _result
        End If

        Try
            SyncAppContext.Current.SyncEngine.SyncProvider.AddInvalidatedItem(mediaId)

            Dim _invalidate As Boolean

            ' If this exact id is being checked now, the check is cancelled and _invalidate stays
            ' False, so the database row is left alone. Any other case asks for the Pending
            ' update, provided the cached file exists.
            If SyncAppContext.Current.SyncEngine.SyncProvider.CheckingInProgress = True AndAlso
                        SyncAppContext.Current.SyncEngine.SyncProvider.SyncingMediaId = mediaId Then
                SyncAppContext.Current.SyncEngine.SyncProvider.Cancel()
            Else
                ' At the moment invalidate launches a recheck of the MD5 with the item in the cache
                ' Subsequently in the new phase of LocalRank this will need to mean that it will re-pull the asset down into the cache
                _invalidate = True
            End If

            ' Get the media item
            Dim _locationCloud = SyncAppContext.Current.SyncEngine _
                                .MyriadDatabase _
                                .Media _
                                .ReadItemLocation(mediaId, MyriadCore6.DataLocations.LocationTypeEnum.Cloud, False)

            ' A cloud location whose file name is 123.mp3 maps to
            ' CachePath\ProfileName\Media\123.mp3. If the provider is not a LocalCacheProvider,
            ' the cast throws and the outer Catch turns the call into a failure.
            Dim _cacheFilename = System.IO.Path.Combine(CType(SyncAppContext.Current.SyncEngine.SyncProvider, GaldeLio.MyriadPlayoutLocalSync6.LocalCacheProvider).CachePath,
                                       SyncAppContext.Current.SyncEngine.Settings.ProfileName,
                                       "Media",
                                       System.IO.Path.GetFileName(_locationCloud))

            Dim _cacheFilenameInvalidated As String = _cacheFilename & ".invalid"

            Dim fiCache As New IO.FileInfo(_cacheFilename)
            ' Renaming to .invalid moves the file off its cache name even when the delete below
            ' throws. A missing file clears _invalidate, so no database update follows.
            If fiCache.Exists Then
                ' Move File
                My.Computer.FileSystem.MoveFile(_cacheFilename, _cacheFilenameInvalidated)

                ' Can we delete the file
                Try
                    DFSDelete(_cacheFilenameInvalidated)
                Catch ex As Exception
                    ' Nah not yet
                End Try
            Else
                _invalidate = False
            End If

            If _invalidate = True Then
                ' Load the database
                Using _databaseSQLiteConn = Await SyncAppContext.Current.SyncEngine.SyncDatabase.OpenConnectionAsync
                    Try
                        ' Invalidate the item
                        Using _updateSQLiteCommand = New SQLiteCommand("UPDATE [t_media] Set [Status] = @Status, [LastCheckedUtc] = @LastCheckedUtc " &
                                            "WHERE [MediaId] = @MediaId",
                                             _databaseSQLiteConn)
                            _updateSQLiteCommand.Parameters.AddWithValue("@MediaId", mediaId)
                            _updateSQLiteCommand.Parameters.AddWithValue("@LastCheckedUtc", Date.UtcNow)
                            _updateSQLiteCommand.Parameters.AddWithValue("@Status", ItemSyncStatusEnum.Pending)

                            Await _updateSQLiteCommand.ExecuteNonQueryAsync()
                        End Using
                    Catch ex As Exception
                        ' Errors from the update are only logged, and the method still reports
                        ' success; an error opening the connection reaches the outer Catch
                        ' instead.
                        Append($"Could not open Local Sync database: {ex.Message}")
                    End Try
                End Using
            End If

            _result.Result = True
        Catch ex As Exception
            AppendException(ex)
        Finally
            ' The Finally runs on every path after AddInvalidatedItem, so the id is removed again
            ' even after an exception.
            SyncAppContext.Current.SyncEngine.SyncProvider.RemoveInvalidatedItem(mediaId)
        End Try

        If _result.Result = True Then
            Append($"Invalidated Media Id {mediaId}")
        Else
            Append($"Failed to invalidate Media Id {mediaId}")
        End If

        Return _result
    End Function
End Class
