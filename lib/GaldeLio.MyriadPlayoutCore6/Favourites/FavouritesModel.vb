Imports System.IO
Imports System.Threading.Tasks
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' The favourites of the playout: the shared sets (files in the data folder's Favourites
    ''' folder), the current set, and firing or cueing a favourite on an available player of the
    ''' media engine. The consoles follow CurrentSetChanged and CurrentSetFavouriteChanged.
    ''' </summary>
    Partial Public Class FavouritesModel
        Public Class CurrentSetChangedEventArgs
            Inherits EventArgs
            Public Property FavouriteSet As FavouritesSet
        End Class

        ''' <summary>
        ''' Adds nothing to FavouritesSet.FavouriteChangedEventArgs; it lets
        ''' CurrentSetFavouriteChanged be raised with the model, not the set, as its sender.
        ''' </summary>
        Public Class CurrentSetKeyChangedEventArgs
            Inherits FavouritesSet.FavouriteChangedEventArgs
        End Class

        Public Event CurrentSetChanged(sender As FavouritesModel, e As CurrentSetChangedEventArgs)
        Public Event CurrentSetFavouriteChanged(sender As FavouritesModel, e As CurrentSetKeyChangedEventArgs)

        ''' <summary>
        ''' WithEvents: assigning CurrentSet unhooks the old set's FavouriteChanged and hooks the
        ''' new one, so only slot changes in the current set are passed on.
        ''' </summary>
        Private WithEvents _CurrentSet As FavouritesSet

        Public Property MyriadDatabase As MyriadDatabase
        Public Property SharedSettings As SharedSettings
        Public Property AppCallback As IAppCallback
        Public Property MediaEngine As MediaEngine
        Public Property StationId As Integer
        Public Property CurrentUser As MyriadUser
        Public Property PersonalSets As New FavouritesSetList
        Public Property SharedSets As New FavouritesSetList
        Public Property NetworkSets As FavouritesSetList

        Public Sub New(database As MyriadDatabase, sharedSettings As SharedSettings)
            MyriadDatabase = database
            Me.SharedSettings = sharedSettings
        End Sub

        Public Property CurrentSet As FavouritesSet
            Get
                Return _CurrentSet
            End Get
            Set(value As FavouritesSet)
                ' Raised on every assignment, including Nothing or the same set again;
                ' ShowFavouritesOnDevices handles it to refresh every device key.
                _CurrentSet = value
                RaiseEvent CurrentSetChanged(Me, New CurrentSetChangedEventArgs With {.FavouriteSet = value})
            End Set
        End Property

        Private Sub _CurrentSet_FavouriteChanged(sender As FavouritesSet, e As FavouritesSet.FavouriteChangedEventArgs) Handles _CurrentSet.FavouriteChanged
            RaiseEvent CurrentSetFavouriteChanged(Me, New CurrentSetKeyChangedEventArgs With {.Index = e.Index, .MediaItem = e.MediaItem})
        End Sub

        ''' <summary>The folder of the shared sets.</summary>
        Public ReadOnly Property SharedSetsFolder As String
            Get
                ' Needs MyriadDatabase, which the constructor sets; the shared sets are the *.xml
                ' files directly inside this folder.
                Return Path.Combine(MyriadDatabase.FileLocations.Data, "Favourites")
            End Get
        End Property

        ''' <summary>Lists the shared sets and makes the first the current set (the current one is kept by title).</summary>
        Public Async Function LoadAllSetsAsync(silentMode As Boolean) As Task
            Dim sets As New FavouritesSetList
            If Directory.Exists(SharedSetsFolder) Then
                ' Sorted by full path with the default string comparison, and ItemReference is the
                ' position from 1 in that order: Breakfast.xml and Drive.xml get 1 and 2. The
                ' titles here are file names, not the files' title attributes.
                For Each file In Directory.GetFiles(SharedSetsFolder, "*.xml").OrderBy(Function(f) f)
                    sets.Items.Add(New FavouritesSetListItem With {.Title = Path.GetFileNameWithoutExtension(file), .Filename = file, .ItemReference = sets.Items.Count + 1})
                Next
            End If
            SharedSets = sets
            ' Keeps the current set when a file name matches its Title and otherwise falls back to
            ' the first file, so a set whose title attribute differs from its file name falls back
            ' as well.
            Dim listItem = If(sets.Items.FirstOrDefault(Function(s) s.Title = CurrentSet?.Title), sets.Items.FirstOrDefault)
            If listItem Is Nothing Then
                ' With no folder or no files the current set is cleared, which still raises
                ' CurrentSetChanged.
                CurrentSet = Nothing
                Return
            End If
            Dim newSet As New FavouritesSet(DbCoreShared.FavouritesTypeEnum.SharedSet, MyriadDatabase, StationId, listItem.ItemReference)
            ' The set is filled before it becomes current, so its per-slot FavouriteChanged events
            ' during loading reach no handler, and the consoles get a single CurrentSetChanged
            ' instead.
            Dim result = Await newSet.LoadFromFileAsync(listItem.Filename)
            ' LoadFromFileAsync has already logged silently; this reports again, honouring
            ' silentMode, and the partly loaded set still becomes current.
            If Not result.Result Then ReportError(result.FailMessage, Nothing, silentMode)
            CurrentSet = newSet
        End Function

        ''' <summary>The current set's favourite index (from 1), or Nothing.</summary>
        Private Function GetFavourite(index As Integer) As FavouriteItemViewModel
            ' Looks up by FavouriteIndex rather than list position; Nothing when there is no
            ' current set or no slot with that index.
            Return CurrentSet?.FavouritesList.FirstOrDefault(Function(i) i.FavouriteIndex = index)
        End Function

        ''' <summary>Fires favourite index of the current set, not waiting for it (a console's key).</summary>
        Public Sub FireFavouriteByIndex(index As Integer)
            ' The task is dropped so that a device key handler returns at once.
            Dim unused = FireFavouriteByIndexAsync(index)
        End Sub

        Public Function FireFavouriteByIndexAsync(index As Integer) As Task(Of MediaPlayerBase)
            ' Firing always reports errors silently, while cueing takes silentMode from its
            ' caller.
            Return PlayFavouriteAsync(GetFavourite(index), FavouritesPreferences.PlayModeEnum.Play, True)
        End Function

        Public Function CueFavouriteByIndexAsync(index As Integer, silentMode As Boolean) As Task(Of MediaPlayerBase)
            Return CueFavouriteAsync(GetFavourite(index), FavouritesPreferences.PlayModeEnum.Play, silentMode)
        End Function

        ''' <summary>Plays the favourite's item on an available player; Nothing when none plays it.</summary>
        Public Async Function PlayFavouriteAsync(item As FavouriteItemViewModel, playMode As FavouritesPreferences.PlayModeEnum, silentMode As Boolean) As Task(Of MediaPlayerBase)
            Dim player = Await CueFavouriteAsync(item, playMode, silentMode).ConfigureAwait(False)
            If player Is Nothing Then Return Nothing
            ' A player that cued but failed to play yields Nothing; because of
            ' ConfigureAwait(False), callers may resume on a pool thread.
            Return If(Await player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eNone).ConfigureAwait(False), player, Nothing)
        End Function

        ''' <summary>Cues the favourite's item on an available player; Nothing when there is no item or player.</summary>
        Public Async Function CueFavouriteAsync(item As FavouriteItemViewModel, playMode As FavouritesPreferences.PlayModeEnum, silentMode As Boolean) As Task(Of MediaPlayerBase)
            Try
                ' An empty slot, a missing item or no media engine gives Nothing without any
                ' report.
                If item Is Nothing OrElse Not item.HasPlayableContent OrElse MediaEngine Is Nothing Then Return Nothing
                ' The player is chosen for the item's content type.
                Dim player = MediaEngine.MediaPlayers.GetAvailablePlayer(item.MediaItem.ContentType)
                If player Is Nothing Then Return Nothing
                Return If(Await player.CueItemAsync(item.MediaItem, New MediaPlayerBase.ItemParams).ConfigureAwait(False), player, Nothing)
            Catch ex As Exception
                ' item cannot be Nothing here, because that case returns before any call that
                ' could throw.
                ReportError($"playing favourite {item.FavouriteIndex}", ex, silentMode)
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
