Imports System.IO
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6.MediaImportWizard
    ''' <summary>
    ''' Brings audio files into a station's database: each new file becomes the next free item of
    ''' the item type. In update mode each file updates the details of the item whose Media ID its
    ''' name holds (as the Media folder names them), without copying the audio.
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
            Dim params As New MyriadMedia.ImportMediaFileParams With {.IsHeaderOnlyImport = UpdateExistingItems}
            If UpdateExistingItems Then
                Return Await MyriadDatabase.Media.ImportMediaFileAsync(CInt(Val(Path.GetFileNameWithoutExtension(fileName))), fileName, params, True)
            End If
            If NextMediaId <= 0 Then Return New MyriadMedia.ImportMediaFileResult With {.FailureReason = $"No Media ID is free for {ItemType}"}
            params.Settings.ForceItemType = ItemType
            Dim result = Await MyriadDatabase.Media.ImportMediaFileAsync(NextMediaId, fileName, params, False)
            If result.Success Then Await InitialiseAsync()
            Return result
        End Function
    End Class
End Namespace
