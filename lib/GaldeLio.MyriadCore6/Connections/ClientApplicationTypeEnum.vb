Namespace GaldeLio.MyriadCore6.Connections
    ''' <summary>The kind of program a client of the playout program's SignalR hub says it is when it authenticates.</summary>
    Public Enum ClientApplicationTypeEnum
        Unknown
        AudioPlayout
        RemoteControl
        AudioBridge
        ConferenceControl
        PglInfoMonitor
        Anywhere
        MyriadPlayoutSplitSimpel
    End Enum
End Namespace
