Imports System.Windows
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6.UI.MediaImportWizard
    ''' <summary>Imports audio files into a station's media (new items in the free Media IDs of their type), or updates the items' details from their files.</summary>
    Public Class MediaImporter
        Public ReadOnly Property Database As MyriadDatabase
        Public ReadOnly Property ProfileName As String
        Public ReadOnly Property Station As StationInfo
        Public ReadOnly Property User As MyriadUser
        ''' <summary>Only the details of items already there are updated.</summary>
        Public ReadOnly Property UpdateOnly As Boolean
        Public Property ItemType As MediaItemTypes = MediaItemTypes.Song

        Public Sub New(database As MyriadDatabase, profileName As String, station As StationInfo, user As MyriadUser, updateOnly As Boolean)
            Me.Database = database
            Me.ProfileName = profileName
            Me.Station = station
            Me.User = user
            Me.UpdateOnly = updateOnly
        End Sub

        ''' <summary>Reads the station's attributes the imported items can carry.</summary>
        Public Function InitialiseAsync() As Task
            Return Database.CacheAllStationAttributesAsync()
        End Function

        ''' <summary>Imports the file as a new item in the first free Media ID of ItemType; the result of the import.</summary>
        Public Async Function ImportFileAsync(filename As String) As Task(Of MyriadMedia.ImportMediaFileResult)
            Dim mediaId = Database.Media.FindFirstAvailableIdByItemType(ItemType, False, True, True)
            If mediaId <= 0 Then Return New MyriadMedia.ImportMediaFileResult With {.FailureReason = "No free Media ID"}
            Return Await Database.Media.ImportMediaFileAsync(mediaId, filename, New MyriadMedia.ImportMediaFileParams, False)
        End Function

        ''' <summary>Updates the item whose Media ID the file's name is from the file's details.</summary>
        Public Async Function UpdateFromFileAsync(filename As String) As Task(Of MyriadMedia.ImportMediaFileResult)
            Dim mediaId As Integer
            If Not Integer.TryParse(IO.Path.GetFileNameWithoutExtension(filename), mediaId) OrElse Database.Media.ReadItem(mediaId, True) Is Nothing Then
                Return New MyriadMedia.ImportMediaFileResult With {.FailureReason = "No item for this file"}
            End If
            Return Await Database.Media.ImportMediaFileAsync(mediaId, filename, New MyriadMedia.ImportMediaFileParams With {.IsHeaderOnlyImport = True}, True)
        End Function
    End Class

    ''' <summary>Asks for the audio files to import and imports them, listing how each went.</summary>
    Public Class MediaImportWizardWindow
        Inherits Window

        Protected ReadOnly Importer As MediaImporter
        Private ReadOnly _Results As New Controls.ListBox

        Public Sub New(importer As MediaImporter, files As List(Of String), mediaEngine As MediaEngine, autoStart As Boolean)
            Me.Importer = importer
            Title = If(importer.UpdateOnly, "Update Media Info", "Import Media")
            Width = 600
            Height = 450
            Content = _Results
            AddHandler Loaded, Async Sub() Await RunAsync(files)
        End Sub

        Private Async Function RunAsync(files As List(Of String)) As Task
            If files Is Nothing OrElse files.Count = 0 Then
                Dim dialog As New Microsoft.Win32.OpenFileDialog With {.Multiselect = True, .Filter = "Audio|*.wav;*.mp3|All files|*.*"}
                If dialog.ShowDialog(Me) <> True Then Return
                files = dialog.FileNames.ToList
            End If
            For Each file In files
                Dim result = Await If(Importer.UpdateOnly, Importer.UpdateFromFileAsync(file), Importer.ImportFileAsync(file))
                _Results.Items.Add($"{IO.Path.GetFileName(file)}: {If(result.Success, $"{result.MediaItem?.MediaId}", result.FailureReason)}")
            Next
        End Function
    End Class

    ''' <summary>The wizard that updates items' details from their files.</summary>
    Public Class UpdateMediaInfoWizardWindow
        Inherits MediaImportWizardWindow

        Public Sub New(importer As MediaImporter, mediaEngine As MediaEngine, autoStart As Boolean)
            MyBase.New(importer, Nothing, mediaEngine, autoStart)
        End Sub
    End Class
End Namespace
