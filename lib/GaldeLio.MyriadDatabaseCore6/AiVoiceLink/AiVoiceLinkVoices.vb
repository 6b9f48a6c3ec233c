Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A voice a voice source offers: its name and the reference the source knows it by.</summary>
    Public Class VoiceInfo
        Public Property Name As String = ""
        Public Property Reference As String = ""
    End Class

    ''' <summary>The voices of one locale (culture name).</summary>
    Public Class VoicesByLocale
        Public Property Locale As String = ""
        Public Property Voices As New List(Of VoiceInfo)
    End Class

    ''' <summary>The station's default voice: its source, rate, reference and (Azure) style.</summary>
    Public Class DefaultVoiceInformation
        Public Property VoiceSource As StationSettings.AiVoiceLinkSettingsClass.VoiceSourceEnum
        Public Property VoiceRate As Double
        Public Property VoiceReference As String
        Public Property VoiceStyle As String
    End Class
End Namespace
