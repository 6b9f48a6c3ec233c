Imports System.Threading
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.SmoothStream6

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' A player of this computer's own, outside the engine's players (an editor's preview): it
    ''' finds an item's media file with its resolver before it cues it, and reports its position
    ''' every tenth of a second while it plays. Its output (the engine's AudioPlayer stand-in)
    ''' measures no levels, so CurrentLevelsChanged is not raised here.
    ''' </summary>
    Public Class MediaPlayerLocal
        Inherits MediaPlayerBase

        Public Event ActualPositionChangedEvent(sender As MediaPlayerBase, e As AudioPlayer.PositionChangedEventArgs)
        Public Event CurrentLevelsChanged(sender As MediaPlayerBase, levels As LevelsStructure)

        Private ReadOnly _PositionTimer As Timer

        Public Sub New()
            MyBase.New(Nothing, -1)
            _PositionTimer = New Timer(Sub(state)
                                           If Me.State.Status = MediaPlayerState.StatusEnum.Playing Then RaiseEvent ActualPositionChangedEvent(Me, New AudioPlayer.PositionChangedEventArgs(Position))
                                       End Sub, Nothing, 100, 100)
        End Sub

        ''' <summary>Finds where an item's media file is before the player takes it.</summary>
        Public Property ResolveMediaLocationAsync As Func(Of MediaPlayerBase, MediaItem, Task)
        Public Property PlayerSettings As PlayerSettings
        Public Property ContentType As MediaContentTypesEnum

        ''' <summary>Sets the player up: its reference, output, the content it plays and its volume in percent.</summary>
        Public Sub InitialisePlayer(reference As Integer, settings As PlayerSettings, contentType As MediaContentTypesEnum, volumePercent As Integer, smoothStreamSettings As SmoothStreamSettings)
            Me.Reference = reference
            PlayerSettings = settings
            Me.ContentType = contentType
            DefaultVolume = volumePercent
            CurrentVolume = DefaultVolume
        End Sub

        Public Overrides Async Function CueItemAsync(item As MediaItem, params As ItemParams) As Task(Of Boolean)
            Dim resolver = ResolveMediaLocationAsync
            If resolver IsNot Nothing AndAlso item IsNot Nothing Then Await resolver(Me, item)
            Return Await MyBase.CueItemAsync(item, params)
        End Function

        ''' <summary>Closes what the player holds.</summary>
        Public Function ClosePlayerAsync() As Task(Of Boolean)
            Return CloseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eNone)
        End Function
    End Class
End Namespace
