Imports GaldeLio.Common6

Namespace GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
    ''' <summary>What a hub serving a media engine tells about the engine's encoders.</summary>
    Public Interface IMediaEngineList
        Function GetMediaEngineEncodersStateAsync() As Task(Of ObjectResult(Of List(Of String)))
    End Interface
End Namespace
