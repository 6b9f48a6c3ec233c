Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' What every audio engine of a station holds: its state, its active items and the commands a
    ''' view or a device line runs on it.
    ''' </summary>
    Public Class QaeBase
        Public Enum DumpTypeEnum
            Normal
        End Enum

        ''' <summary>
        ''' Carries the item an engine event is about, such as the log item update
        ''' ChangeItemChainTypeAsync raises.
        ''' </summary>
        Public Class QaeItemEventArgs
            Inherits EventArgs

            Public Sub New(item As QaeBaseItem)
                Me.Item = item
            End Sub

            Public ReadOnly Property Item As QaeBaseItem
        End Class

        ''' <summary>Where an item stands, as sent to the engine's remote subscribers.</summary>
        Public Class QaeItemPositionUpdate
            ''' <summary>
            ''' Every value is stored as given, with no range checks.
            ''' </summary>
            Public Sub New(playedTs As TimeSpan, remainingToNextTs As TimeSpan, remainingTs As TimeSpan, currentSection As MediaPlayerState.CurrentSectionEnum, percentPlayed As Double, warningSeconds As Integer)
                Me.PlayedTs = playedTs
                Me.RemainingToNextTs = remainingToNextTs
                Me.RemainingTs = remainingTs
                Me.CurrentSection = currentSection
                Me.PercentPlayed = percentPlayed
                Me.WarningSeconds = warningSeconds
            End Sub

            Public ReadOnly Property PlayedTs As TimeSpan
            Public ReadOnly Property RemainingToNextTs As TimeSpan
            Public ReadOnly Property RemainingTs As TimeSpan
            Public ReadOnly Property CurrentSection As MediaPlayerState.CurrentSectionEnum
            Public ReadOnly Property PercentPlayed As Double
            Public ReadOnly Property WarningSeconds As Integer
        End Class

        ''' <summary>
        ''' Both are created with the object and never replaced; ActiveItems comes from the
        ''' parameterless constructor, so it is an engine list that passes on its items' state
        ''' changes.
        ''' </summary>
        Public ReadOnly Property QaeState As New QaeState
        Public ReadOnly Property ActiveItems As New QaeItems

        ''' <summary>
        ''' The commands stay Nothing until something assigns them, so a view bound to them finds
        ''' none before that.
        ''' </summary>
        Public Property ChangeModeCommand As DelegateCommand(Of DbCoreShared.QaeModeEnum)
        Public Property DumpItemCommand As DelegateCommand(Of QaeBaseItem)
        Public Property ToggleItemChainTypeCommand As DelegateCommand(Of QaeBaseItem)
        Public Property RecalculateTimingCommand As DelegateCommand
    End Class
End Namespace
