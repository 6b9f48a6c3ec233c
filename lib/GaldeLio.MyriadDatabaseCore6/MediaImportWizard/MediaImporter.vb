Imports System.IO
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6.MediaImportWizard
    ''' <summary>
    ''' Brings audio files into a station's database: each new file becomes the next free item of
    ''' the item type. In update mode each file updates the stored item whose Media ID its name holds
    ''' (as the Media folder names them): its length and audio format are read from the file, all
    ''' else is kept, and the audio is not copied.
    ''' </summary>
    Public Class MediaImporter
        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property ProfileName As String
        Public ReadOnly Property StationInfo As StationInfo
        Public ReadOnly Property CurrentUser As MyriadUser
        Public ReadOnly Property UpdateExistingItems As Boolean
        Public Property ItemType As MediaItemTypes = MediaItemTypes.Song
        ''' <summary>The Media ID the next new file goes to; 0 when none is free.</summary>
        Public Property NextMediaId As Integer

        Sub New(database As MyriadDatabase, profileName As String, stationInfo As StationInfo, user As MyriadUser, updateExistingItems As Boolean)
            MyriadDatabase = database
            Me.ProfileName = profileName
            Me.StationInfo = stationInfo
            CurrentUser = user
            Me.UpdateExistingItems = updateExistingItems
        End Sub

        ''' <summary>Finds the first free Media ID of the item type.</summary>
        Public Async Function InitialiseAsync() As Task
            NextMediaId = Await Task.Run(Function() MyriadDatabase.Media.FindFirstAvailableIdByItemType(ItemType, False, False, True))
        End Function

        ''' <summary>Imports (or, in update mode, updates from) the file.</summary>
        Public Async Function ImportFileAsync(fileName As String) As Task(Of MyriadMedia.ImportMediaFileResult)
            If UpdateExistingItems Then
                Dim mediaId = CInt(Val(Path.GetFileNameWithoutExtension(fileName)))
                Dim item = Await Task.Run(Function() MyriadDatabase.Media.ReadItem(mediaId, True))
                If item Is Nothing Then Return New MyriadMedia.ImportMediaFileResult With {.FailureReason = $"There is no media item {mediaId} to update"}
                If Not UpdateItemFromFile(item, fileName) Then Return New MyriadMedia.ImportMediaFileResult With {.FailureReason = $"The audio file '{fileName}' could not be read"}
                If Not Await Task.Run(Function() MyriadDatabase.Media.WriteItem(item, MediaItemAdditionalInfoEnum.All, MyriadMedia.WriteMediaItemFlags.None)) Then Return New MyriadMedia.ImportMediaFileResult With {.FailureReason = $"Media item {mediaId} could not be written to the database"}
                Return New MyriadMedia.ImportMediaFileResult With {.Success = True, .MediaItem = item}
            End If
            Dim params As New MyriadMedia.ImportMediaFileParams
            If NextMediaId <= 0 Then Return New MyriadMedia.ImportMediaFileResult With {.FailureReason = $"No Media ID is free for {ItemType}"}
            params.Settings.ForceItemType = ItemType
            Dim result = Await MyriadDatabase.Media.ImportMediaFileAsync(NextMediaId, fileName, params, False)
            If result.Success Then Await InitialiseAsync()
            Return result
        End Function

        ''' <summary>Sets the item's length and audio format from the audio file; False, leaving the item as it was, when the file can't be read.</summary>
        Private Shared Function UpdateItemFromFile(item As MyriadMediaEngineCore6.MediaItem, fileName As String) As Boolean
            Dim length = Multimedia6.MultimediaMethods.ReadAudioFileLength(fileName)
            If length Is Nothing Then Return False
            item.TotalLength = length.Result
            item.AudioFormat = If(Multimedia6.MultimediaMethods.ReadAudioFormatFromAudioFile(fileName), item.AudioFormat)
            item.LastModifiedDateTime = Date.UtcNow
            Return True
        End Function
    End Class
End Namespace
