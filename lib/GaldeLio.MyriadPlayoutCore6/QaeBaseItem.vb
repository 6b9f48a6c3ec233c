Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' A log item taken into a station's audio engine: the player it is cued in, whether it has
    ''' started, is paused or has completed, and the section it is playing.
    ''' </summary>
    Public Class QaeBaseItem
        Public Class StateChangeEventArgs
            Inherits EventArgs

            Public Enum ChangeTypeEnum
                PositionChange
                Paused
                Resumed
                SecondaryStarted
                SecondaryCompleted
                PlaylistUpdated
            End Enum

            Public Sub New(changeType As ChangeTypeEnum)
                Me.ChangeType = changeType
            End Sub

            Public ReadOnly Property ChangeType As ChangeTypeEnum
        End Class

        ''' <summary>Where the item stands: played and remaining time, time to the next item, section, percent played.</summary>
        Public Class StateChangePositionEventArgs
            Inherits StateChangeEventArgs

            Public Sub New(playedTimeActual As TimeSpan, reminingTimeToNext As TimeSpan, remainingTimeActual As TimeSpan, currentSection As MediaPlayerState.CurrentSectionEnum, percentPlayedActual As Double, warningSeconds As Integer)
                MyBase.New(ChangeTypeEnum.PositionChange)
                Me.PlayedTimeActual = playedTimeActual
                Me.ReminingTimeToNext = reminingTimeToNext
                Me.RemainingTimeActual = remainingTimeActual
                Me.CurrentSection = currentSection
                Me.PercentPlayedActual = percentPlayedActual
                Me.WarningSeconds = warningSeconds
            End Sub

            Public ReadOnly Property PlayedTimeActual As TimeSpan
            Public ReadOnly Property ReminingTimeToNext As TimeSpan
            Public ReadOnly Property RemainingTimeActual As TimeSpan
            Public ReadOnly Property CurrentSection As MediaPlayerState.CurrentSectionEnum
            Public ReadOnly Property PercentPlayedActual As Double
            Public ReadOnly Property WarningSeconds As Integer
        End Class

        Public Event StateChangeEvent(sender As QaeBaseItem, e As StateChangeEventArgs)

        Public Sub New()
        End Sub

        Public Sub New(logItem As LogItem)
            Me.LogItem = logItem
        End Sub

        Public Property LogItem As LogItem
        Public Property QaeType As DbCoreShared.QaeTypeEnum

        ''' <summary>The player the item is cued or playing in; Nothing until it is cued.</summary>
        <JsonIgnore>
        Public Property Player As MediaPlayerBase

        ''' <summary>An item played over this one, reported under its own log item.</summary>
        Public Property SecondaryQaeItem As QaeBaseItem

        Public Property CurrentSection As MediaPlayerState.CurrentSectionEnum
        ''' <summary>1 once the item has started playing, 0 before.</summary>
        Public Property HasStarted As Integer
        Public Property IsPaused As Boolean
        Public Property IsCompleted As Boolean
        Public Property StartDateTimeUtc As Date

        ''' <summary>Whether the item's log item takes part in a chain (its chain type is known).</summary>
        Public ReadOnly Property HasChainType As Boolean
            Get
                Return LogItem IsNot Nothing AndAlso LogItem.ChainType <> LogItemChainTypeEnum.Undefined
            End Get
        End Property

        Public ReadOnly Property IsPausable As Boolean
            Get
                Return Player IsNot Nothing AndAlso HasStarted > 0 AndAlso Not IsCompleted
            End Get
        End Property

        ''' <summary>Pauses the playing item, or plays the paused one on.</summary>
        Public Sub TogglePlayPause()
            If Not IsPausable Then Return
            If IsPaused Then
                Player.PlayAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eUser)
            Else
                Player.PauseAsync(MediaPlayerState.PlayerEventArgs.ActionSourceEnum.eUser)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return If(LogItem?.MediaItem?.Title, If(LogItem?.ItemTitle, ""))
        End Function

        Friend Sub RaiseStateChange(e As StateChangeEventArgs)
            RaiseEvent StateChangeEvent(Me, e)
        End Sub
    End Class
End Namespace
