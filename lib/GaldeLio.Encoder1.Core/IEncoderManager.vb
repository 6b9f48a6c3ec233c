Namespace GaldeLio.Encoder1.Core
    ''' <summary>
    ''' The encoder service's SignalR hub "EncoderManager": the methods a client invokes, and the
    ''' notifications (LevelsChanged to StatusChanged) the hub sends to its clients. A class, so
    ''' that its result types can be imported.
    ''' </summary>
    Public MustInherit Class IEncoderManager

        ''' <summary>
        ''' The result of a hub call that returns no data: a Boolean outcome with two message texts
        ''' from the service.
        ''' </summary>
        Public Class BooleanResult
            Public Property Result As Boolean
            Public Property FailMessage As String
            Public Property ExceptionMessage As String
        End Class

        ''' <summary>
        ''' The same shape as BooleanResult but carrying a value of type T, as GetRecentEvents does
        ''' with its event list.
        ''' </summary>
        Public Class ObjectResult(Of T)
            Public Property Result As T
            Public Property FailMessage As String
            Public Property ExceptionMessage As String
        End Class

        ''' <summary>An audio input of the encoder's machine.</summary>
        Public Class WaveDeviceInfo
            Public Property DeviceNumber As Integer
            Public Property Name As String
        End Class

        ''' <summary>
        ''' Methods a client invokes on the hub; encoders are addressed by their Guid string.
        ''' </summary>
        Public MustOverride Function GetAllEncodersInfo() As List(Of EncoderInfo)
        Public MustOverride Function StartEncoder(encoderGuid As String) As BooleanResult
        Public MustOverride Function StopEncoder(encoderGuid As String) As BooleanResult
        Public MustOverride Function SetNowPlaying(encoderGuid As String, title As String, artist As String) As BooleanResult
        ''' <summary>
        ''' Addresses the encoder by its ExternalReference instead of its Guid, so a caller that
        ''' knows only that reference can set now playing.
        ''' </summary>
        Public MustOverride Function SetNowPlayingByExternalReference(externalReference As String, title As String, artist As String) As BooleanResult
        ''' <summary>
        ''' The list comes back inside an ObjectResult, so a failure carries the same message texts
        ''' as a BooleanResult.
        ''' </summary>
        Public MustOverride Function GetRecentEvents(encoderGuid As String, topItemCount As Integer) As ObjectResult(Of List(Of EventLogItem))
        Public MustOverride Function GetServerSettings() As ServerSettings
        Public MustOverride Function SetServerSettings(settings As ServerSettings) As BooleanResult
        Public MustOverride Function ReReadLicense() As BooleanResult
        Public MustOverride Function GetWaveInDevices() As List(Of WaveDeviceInfo)

        ''' <summary>
        ''' Notifications the hub sends to clients. Each names the encoder by its Guid string, and
        ''' NowPlayingChanged, IsStreamingChanged and StatusChanged carry values matching
        ''' EncoderInfo's notifying properties.
        ''' </summary>
        Public MustOverride Sub LevelsChanged(encoderGuid As String, levels As EncoderLevels)
        Public MustOverride Sub NowPlayingChanged(encoderGuid As String, nowPlayingSimple As String, nowPlayingTitle As String, nowPlayingArtist As String)
        Public MustOverride Sub NewLogEvents(encoderGuid As String, events As List(Of EventLogItem))
        Public MustOverride Sub IsStreamingChanged(encoderGuid As String, isStreaming As Boolean)
        Public MustOverride Sub StatusChanged(encoderGuid As String, status As EncoderInfo.EncoderStatus)

    End Class
End Namespace
