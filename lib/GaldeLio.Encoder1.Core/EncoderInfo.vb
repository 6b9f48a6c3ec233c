Namespace GaldeLio.Encoder1.Core
    ''' <summary>One encoder of the encoder service, as the service reports it.</summary>
    Public Class EncoderInfo
        Public Enum EncoderStatus
            Stopped
            Starting
            Running
            Stopping
            Failed
        End Enum

        Public Property Guid As String
        Public Property ExternalReference As String
        Public Property IsStreaming As Boolean
        Public Property Status As EncoderStatus
        Public Property NowPlayingSimple As String
        Public Property NowPlayingTitle As String
        Public Property NowPlayingArtist As String
    End Class

    ''' <summary>An encoder's input levels.</summary>
    Public Class EncoderLevels
        Public Property LeftLevel As Double
        Public Property RightLevel As Double
    End Class

    ''' <summary>An entry of an encoder's event log.</summary>
    Public Class EventLogItem
        Public Property DateTimeUtc As Date
        Public Property Message As String
    End Class

    ''' <summary>The encoder service's settings: its encoders.</summary>
    Public Class ServerSettings
        Public Property Encoders As List(Of EncoderInfo)
    End Class
End Namespace
