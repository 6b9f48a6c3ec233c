Imports GaldeLio.MyriadMediaEngineCore6.MediaPlayerState.PlayerEventArgs
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media item information tile: the details of the item shown, which it can play (and pause or stop) in one of the engine's players.</summary>
    Public Class MediaItemInfoView
        Inherits ViewTileBase
        Implements IViewTileDatabase, IViewTileEngine

        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        Public Property MediaEngine As MediaEngine Implements IViewTileEngine.MediaEngine
        Public Property PadMediaList As MediaList Implements IViewTileEngine.PadMediaList

        Public ReadOnly Property Item As MediaItem
        Public ReadOnly Property WarningsTabItem As New TabItem With {.Header = "Warnings"}
        Public ReadOnly Property PlayPauseCommand As New DelegateCommand(Sub() PlayAsync(True))
        Public ReadOnly Property PlayStopCommand As New DelegateCommand(Sub() PlayAsync(False))

        Private _Player As MediaPlayerBase
        Private _IsPlaying As Boolean

        Public Async Function DisplayItemAsync(item As MediaItem) As Task(Of Boolean)
            Await StopAsync()
            _Item = item
            RefreshDetails()
            Return item IsNot Nothing
        End Function

        ''' <summary>Plays the item; while it plays, pauses it (pause True) or stops it.</summary>
        Private Async Function PlayAsync(pause As Boolean) As Task(Of Boolean)
            If _IsPlaying Then
                _IsPlaying = False
                Return If(pause, Await _Player.PauseAsync(ActionSourceEnum.eAutomation), Await StopAsync())
            End If
            If Item Is Nothing Then Return False
            If _Player Is Nothing Then
                _Player = MediaEngine?.MediaPlayers.GetAvailablePlayer(MyriadCore6.MediaContentTypesEnum.Audio)
                If _Player Is Nothing OrElse Not Await _Player.CueItemAsync(Item, Nothing) Then Return False
            End If
            _IsPlaying = Await _Player.PlayAsync(ActionSourceEnum.eAutomation)
            Return _IsPlaying
        End Function

        Private Async Function StopAsync() As Task(Of Boolean)
            _IsPlaying = False
            Dim player = _Player
            _Player = Nothing
            Return player Is Nothing OrElse Await player.CloseAsync(ActionSourceEnum.eAutomation)
        End Function

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            Return If(Item Is Nothing, {}, {$"{Item.MediaId}  {Item.Title}"})
        End Function

        Public Overrides Sub StopTile(unloading As Boolean)
            StopAsync()
        End Sub
    End Class
End Namespace
