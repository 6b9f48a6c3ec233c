Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerState
        ''' <summary>Which part of an item a player is cued to play on its own.</summary>
        Public Enum SegmentTypeEnum
            Full
            Intro
            Hook
            Extro
        End Enum
    End Class

    Partial Public Class MediaTiming
        ''' <summary>The items whose markers the start, middle and end were taken from; 0 for the item's own.</summary>
        Public Property StartMediaId As Integer
        Public Property MiddleMediaId As Integer
        Public Property EndMediaId As Integer
    End Class

    Partial Public Class MediaPlayerBase
        ''' <summary>The player's name: its settings' name, else "Player" and its reference.</summary>
        Public ReadOnly Property Name As String
            Get
                Return If(String.IsNullOrEmpty(Settings?.Name), $"Player {Reference}", Settings.Name)
            End Get
        End Property
    End Class

    Partial Public Class MediaEngine
        ''' <summary>A free player for the item (every player plays every kind of item); Nothing when none is free.</summary>
        Public Function GetAvailablePlayerByItemType(contentType As MyriadCore6.MediaContentTypesEnum, itemType As MyriadCore6.MediaItemTypes) As MediaPlayerBase
            Return MediaPlayers.GetAvailablePlayer(contentType)
        End Function
    End Class
End Namespace
