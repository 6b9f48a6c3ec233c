Namespace GaldeLio.Common6.Updates
    ''' <summary>How often the program looks for an update; a later member is more often.</summary>
    Public Enum CheckFrequencyEnum
        Monthly
        Daily
    End Enum

    ''' <summary>The update settings of a profile: whether and how often to look, which test tracks to take, and the feed.</summary>
    Public Class UpdateSettings
        Public Property IsEnabled As Boolean
        Public Property CheckFrequency As CheckFrequencyEnum = CheckFrequencyEnum.Monthly
        Public Property IncludeAlpha As Boolean
        Public Property IncludeBeta As Boolean
        ''' <summary>Where the update feeds are published; empty while none is set.</summary>
        Public Property AppCastBaseUrl As String = ""

        ''' <summary>The feed of the product for the track these settings take (alpha, beta or release).</summary>
        Public Function GetAppCastUrl(productGuid As String) As String
            Dim track = If(IncludeAlpha, "alpha", If(IncludeBeta, "beta", "release"))
            Return $"{AppCastBaseUrl.TrimEnd("/"c)}/{productGuid}/{track}.xml"
        End Function
    End Class

    ''' <summary>The update settings as a profile holds them: configured once they have been saved.</summary>
    Public Class UpdatesSettingsContainer
        Public Property IsSettingsConfigured As Boolean
        Public Property Settings As New UpdateSettings
    End Class
End Namespace
