Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadMedia
        Public Sub New()
        End Sub

        ''' <summary>The title every file of a media item starts with: its id in eight digits, e.g. "00001234".</summary>
        Public Shared Function GetMediaItemFileTitle(mediaId As Integer) As String
            ' The "00000000" format pads to at least eight digits, and InvariantCulture keeps the
            ' digits independent of locale. Longer IDs are not cut: 123456789 gives nine digits.
            Return mediaId.ToString("00000000", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function IsMediaIdValid(mediaId As Integer) As Boolean
            ' Valid IDs run from 1 to MaxMediaId inclusive; 0 and negatives fail.
            Return mediaId > 0 AndAlso mediaId <= Database.MaxMediaId
        End Function

        ''' <summary>The item's audio file, e.g. "...\Media\00001234.mp3".</summary>
        Public Function GetItemFilename(mediaId As Integer, formatType As AudioFormat.FormatTypeEnum) As String
            ' mp3 is written as a literal; every other format uses its enum member's name as the
            ' extension. The folder is always the ID's Local location.
            Return Path.Combine(Database.FileLocations.GetMediaItemBaseLocation(mediaId, DataLocations.LocationTypeEnum.Local), GetMediaItemFileTitle(mediaId) & "." & If(formatType = AudioFormat.FormatTypeEnum.mp3, "mp3", formatType.ToString))
        End Function

        ''' <summary>Every file of the item in its media folder and the folders below it (images, previews).</summary>
        Public Function GetMediaItemFiles(mediaId As Integer, locationType As DataLocations.LocationTypeEnum, includeSubFolders As Boolean) As List(Of String)
            Dim folder = Database.FileLocations.GetMediaItemBaseLocation(mediaId, locationType)
            ' A missing folder yields an empty list instead of letting GetFiles throw.
            If Not Directory.Exists(folder) Then Return New List(Of String)
            ' The pattern matches every file whose name starts with the eight-digit title, e.g.
            ' 00001234.mp3 for ID 1234. With includeSubFolders, the folders below are searched
            ' too.
            Return Directory.GetFiles(folder, GetMediaItemFileTitle(mediaId) & "*.*", If(includeSubFolders, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)).ToList
        End Function

        ''' <summary>As GetMediaItemFiles, without the transfer files (.new, .old) a copy leaves behind.</summary>
        Public Function GetMediaItemFilesEx(mediaId As Integer, locationType As DataLocations.LocationTypeEnum, includeSubFolders As Boolean) As List(Of String)
            ' The suffix tests ignore case, so .NEW or .Old files are left out as well.
            Return GetMediaItemFiles(mediaId, locationType, includeSubFolders).Where(Function(f) Not f.EndsWith(".new", StringComparison.OrdinalIgnoreCase) AndAlso Not f.EndsWith(".old", StringComparison.OrdinalIgnoreCase)).ToList
        End Function

        Public Function ReadItemLocation(mediaId As Integer, locationType As DataLocations.LocationTypeEnum, checkExists As Boolean) As String
            ' The async read runs on the thread pool and .Result blocks until it ends, so this
            ' call is synchronous. Items being deleted are included.
            Dim read = Task.Run(Function() ReadItemsAsync(New List(Of Integer) From {mediaId}, 0, True, MediaItemAdditionalInfoEnum.None)).Result
            ' A failed read is rethrown rather than turned into an empty string.
            If read.Exception IsNot Nothing Then Throw read.Exception
            Dim item = read.Result?.FirstOrDefault
            ' An empty string covers both cases: no such item, or, with checkExists, a location
            ' where no file is present.
            If item Is Nothing OrElse (checkExists AndAlso Not File.Exists(item.MediaLocation)) Then Return ""
            Return item.MediaLocation
        End Function

        ''' <summary>
        ''' The items of the ids (table Media). A negative length marks an item that is being
        ''' deleted; includeDeleted keeps those.
        ''' </summary>
        Public Async Function ReadItemsAsync(mediaIds As List(Of Integer), stationId As Integer, includeDeleted As Boolean, additionalInfo As MediaItemAdditionalInfoEnum) As Task(Of Common6.ObjectResult(Of MediaItems))
            Dim items As New MediaItems
            ' An empty ID list returns an empty success without opening a connection.
            If mediaIds.Count = 0 Then Return New Common6.ObjectResult(Of MediaItems)(items)
            Try
                Using connection = Await Database.GetConnectionAsync(), command = connection.CreateCommand
                    ' Each ID gets its own parameter, @Id0, @Id1 and so on, so values never enter
                    ' the SQL text; e.g. IDs {7, 9} give "IN (@Id0,@Id1)".
                    Dim names = mediaIds.Select(Function(id, i) $"@Id{i}").ToList
                    For i = 0 To mediaIds.Count - 1
                        command.Parameters.AddWithValue(names(i), mediaIds(i))
                    Next
                    command.CommandText = $"SELECT MediaId, Title, ItemType, DurationMs, AudioFormat, LastModifiedUtc FROM Media WHERE MediaId IN ({String.Join(",", names)})"
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            Dim item As New MediaItem With {
                                .MediaId = SafeItem(reader, "MediaId", 0),
                                .Title = SafeItem(reader, "Title", ""),
                                .ItemType = CType(SafeItem(reader, "ItemType", 0), MediaItemTypes),
                                .TotalLength = TimeSpan.FromMilliseconds(SafeItem(reader, "DurationMs", 0)),
                                .AudioFormat = New AudioFormat With {.FormatType = CType(SafeItem(reader, "AudioFormat", 0), AudioFormat.FormatTypeEnum)},
                                .LastModifiedDateTime = SafeItem(reader, "LastModifiedUtc", Date.MinValue)}
                            ' The location is derived from the ID and format through
                            ' GetItemFilename, not read from the row.
                            item.MediaLocation = GetItemFilename(item.MediaId, item.AudioFormat.FormatType)
                            ' A negative TotalLength marks an item being deleted, and such items
                            ' are dropped unless includeDeleted. A length of exactly zero is kept.
                            If includeDeleted OrElse item.TotalLength >= TimeSpan.Zero Then items.Add(item)
                        End While
                    End Using
                End Using
                Return New Common6.ObjectResult(Of MediaItems)(items)
            Catch ex As Exception
                ' Any exception, not just SqlException, comes back inside the result instead of
                ' being thrown.
                Return New Common6.ObjectResult(Of MediaItems)(ex)
            End Try
        End Function

        ''' <summary>The item, or Nothing when the database has none of that id.</summary>
        Public Async Function ReadItemStatusAsync(mediaId As Integer, includeDeleted As Boolean) As Task(Of MediaItem)
            ' If the read failed, Result is Nothing and ?. yields Nothing; if no row matched,
            ' FirstOrDefault yields Nothing. Both give the same answer.
            Return (Await ReadItemsAsync(New List(Of Integer) From {mediaId}, 0, includeDeleted, MediaItemAdditionalInfoEnum.None)).Result?.FirstOrDefault
        End Function

        Public Async Function DeleteItemAsync(mediaId As Integer, owner As Object, silentMode As Boolean) As Task(Of Boolean)
            ' Delegates with no flags, so DeleteFiles is off and the item's files stay on disk.
            ' Only the Boolean of the result is returned.
            Return (Await DeleteItemAsync(mediaId, owner, New Media.DeleteItemParams(WriteMediaItemFlags.None))).Result
        End Function

        ''' <summary>
        ''' Deletes the item's row, and its files when the flags say so; the deletion is recorded in
        ''' DeletedMedia, where the local sync reads it.
        ''' </summary>
        Public Async Function DeleteItemAsync(mediaId As Integer, owner As Object, params As Media.DeleteItemParams) As Task(Of Common6.BooleanResult)
            Try
                ' The batch runs in order: attributes first, then the Media row, then a
                ' DeletedMedia record stamped with UTC now. The insert runs even when no Media row
                ' matched.
                Using connection = Await Database.GetConnectionAsync(), command As New SqlCommand("DELETE FROM MediaAttributes WHERE MediaId = @MediaId; DELETE FROM Media WHERE MediaId = @MediaId; INSERT INTO DeletedMedia (MediaId, DeletedDateUtc) VALUES (@MediaId, @DeletedDateUtc)", connection)
                    command.Parameters.AddWithValue("@MediaId", mediaId)
                    command.Parameters.AddWithValue("@DeletedDateUtc", Date.UtcNow)
                    Await command.ExecuteNonQueryAsync()
                End Using
                ' Files are removed only after the rows are gone, including those in the folders
                ' below.
                If params.Flags.HasFlag(WriteMediaItemFlags.DeleteFiles) Then
                    For Each file In GetMediaItemFiles(mediaId, DataLocations.LocationTypeEnum.Local, True)
                        Common6.DFSDelete(file)
                    Next
                End If
                Return New Common6.BooleanResult(True)
            Catch ex As Exception
                ' If a file delete throws, the rows are already deleted, yet the result still says
                ' False and carries the exception.
                Return New Common6.BooleanResult(False, ex)
            End Try
        End Function

        ''' <summary>Writes the item's files into one zip file.</summary>
        Public Async Function ExportTransportFileAsync(mediaId As Integer, filename As String, params As ExportTransportFileParams, silentMode As Boolean) As Task(Of Boolean)
            Try
                Await Task.Run(Sub()
                                   ' ZipArchiveMode.Create needs a new file, so an existing one is
                                   ' removed first.
                                   If File.Exists(filename) Then File.Delete(filename)
                                   Using archive = ZipFile.Open(filename, ZipArchiveMode.Create)
                                       ' Only files in the top folder go in. Each entry is named
                                       ' by file name alone, so every entry sits at the archive
                                       ' root.
                                       For Each file In GetMediaItemFiles(mediaId, DataLocations.LocationTypeEnum.Local, False)
                                           archive.CreateEntryFromFile(file, Path.GetFileName(file), params.CompressionLevel)
                                       Next
                                   End Using
                               End Sub)
                Return True
            Catch ex As Exception
                ' Any exception is reported according to silentMode, and the method returns False.
                ReportError($"Exporting media item {mediaId}", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>Puts the files of a transport file into the item's media folder.</summary>
        Public Async Function ImportTransportFileAsync(mediaId As Integer, filename As String, params As ImportTransportFileParams, silentMode As Boolean) As Task(Of ImportMediaFileResult)
            Try
                ' The destination is the local folder of mediaId, whatever ID the archive's file
                ' names carry.
                Dim folder = Database.FileLocations.GetMediaItemBaseLocation(mediaId, DataLocations.LocationTypeEnum.Local)
                Await Task.Run(Sub()
                                   Using archive = ZipFile.OpenRead(filename)
                                       For Each entry In archive.Entries
                                           Dim target = Path.Combine(folder, entry.Name)
                                           ' A file of the same name already in the folder is
                                           ' overwritten.
                                           entry.ExtractToFile(target, True)
                                           ' entry.LastWriteTime is a DateTimeOffset; .DateTime
                                           ' drops its offset, and SetLastWriteTime treats the
                                           ' value as local time.
                                           If params.PreserveLastModifiedDate Then File.SetLastWriteTime(target, entry.LastWriteTime.DateTime)
                                       Next
                                   End Using
                               End Sub)
                ' Success depends on the database holding the item, deleted items included. The
                ' extracted files stay in place even when it does not.
                Dim item = Await ReadItemStatusAsync(mediaId, True)
                Return New ImportMediaFileResult With {.Success = item IsNot Nothing, .MediaItem = item, .FailureReason = If(item Is Nothing, $"Media item {mediaId} is not in the database", "")}
            Catch ex As Exception
                ReportError($"Importing {filename}", ex, silentMode)
                ' Success keeps its default False and MediaItem stays Nothing; the exception
                ' message becomes the reason.
                Return New ImportMediaFileResult With {.FailureReason = ex.Message}
            End Try
        End Function
    End Class
End Namespace
