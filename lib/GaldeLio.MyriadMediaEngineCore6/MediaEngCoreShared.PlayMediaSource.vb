Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaEngCoreShared
        ''' <summary>What asked for an item to be played or cued.</summary>
        Public Enum PlayMediaSourceEnum
            UnknownIgnored
            PositionNotification
            ExternalClient
            HardwareInput
            FromPlaylist
        End Enum
    End Class
End Namespace
