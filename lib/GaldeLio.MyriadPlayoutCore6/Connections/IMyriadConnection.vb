Namespace GaldeLio.MyriadPlayoutCore6.Connections
    ''' <summary>An outside connection of a station (encoder service, OCP, splits).</summary>
    Public Interface IMyriadConnection
        Enum StatusEnum
            Disconnected
            Connecting
            Connected
            ErrorWithIssue
        End Enum
    End Interface

    ''' <summary>Where a social media message comes from.</summary>
    Public Enum SendSocialMessageSourceEnum
        None
    End Enum
End Namespace
