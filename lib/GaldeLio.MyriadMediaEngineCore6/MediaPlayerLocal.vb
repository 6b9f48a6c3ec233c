Imports System.Threading
Imports GaldeLio.Multimedia6
Imports GaldeLio.SmoothStream6

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' A player of this computer's own, outside the engine's players (an editor's preview): it
    ''' reports its position every tenth of a second while it plays. Its output (the engine's
    ''' AudioPlayer stand-in) measures no levels, so CurrentLevelsChanged is not raised here.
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
    End Class
End Namespace
