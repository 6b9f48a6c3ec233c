Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>How a quick play or quick cue is to be carried out.</summary>
    Public Enum QuickPlayMediaModeEnum
        Normal
        PlayNormal
        Immediate
        PlayStartOfMediaItem
        Audio
        EMP
        Video
        Preview
    End Enum

    ''' <summary>The order in which players are chosen for an item.</summary>
    Public Class PlayerOrderSettings
        Public Enum ItemTypesEnum
            NotSet
            Undefined
        End Enum
    End Class

    ''' <summary>An item to play (or cue) at once on a free player: what, how, from where, and on which engine or player.</summary>
    Public Class QuickPlayParams
        Public Property MediaEngine As MediaEngine
        Public Property MyriadDatabase As MyriadDatabaseBase
        ''' <summary>The station the item is cued for; Nothing until the caller or the program sets it.</summary>
        Public Property StationId As Integer?
        Public Property Item As MediaItem
        Public Property PlayMode As QuickPlayMediaModeEnum
        Public Property PlaySource As MediaEngCoreShared.PlayMediaSourceEnum
        Public Property Reference As String
        Public Property PlayerItemTypeOrder As PlayerOrderSettings.ItemTypesEnum
        ''' <summary>The player to use; -1 lets the engine choose.</summary>
        Public Property ForcePlayerIndex As Integer = -1

        Public Sub New()
        End Sub

        Public Sub New(item As MediaItem, playMode As QuickPlayMediaModeEnum, playSource As MediaEngCoreShared.PlayMediaSourceEnum, playerItemTypeOrder As PlayerOrderSettings.ItemTypesEnum)
            Me.Item = item
            Me.PlayMode = playMode
            Me.PlaySource = playSource
            Me.PlayerItemTypeOrder = playerItemTypeOrder
        End Sub

        Public Sub New(mediaEngine As MediaEngine, item As MediaItem, playMode As QuickPlayMediaModeEnum, playSource As MediaEngCoreShared.PlayMediaSourceEnum, playerItemTypeOrder As PlayerOrderSettings.ItemTypesEnum)
            Me.New(item, playMode, playSource, playerItemTypeOrder)
            Me.MediaEngine = mediaEngine
        End Sub

        Public Sub New(mediaEngine As MediaEngine, item As MediaItem, playMode As QuickPlayMediaModeEnum, playSource As MediaEngCoreShared.PlayMediaSourceEnum, reference As String, playerItemTypeOrder As PlayerOrderSettings.ItemTypesEnum)
            Me.New(mediaEngine, item, playMode, playSource, playerItemTypeOrder)
            Me.Reference = reference
        End Sub
    End Class
End Namespace
