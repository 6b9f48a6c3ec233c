Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaEngine
        ''' <summary>A free player for an item of this content and item type (every player plays every kind).</summary>
        Public Function GetAvailablePlayerByItemType(contentType As MediaContentTypesEnum, itemType As MediaItemTypes) As MediaPlayerBase
            Return MediaPlayers.GetAvailablePlayer(contentType)
        End Function
    End Class
End Namespace
