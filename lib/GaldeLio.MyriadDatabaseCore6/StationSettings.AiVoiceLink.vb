Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class StationSettings
        ''' <summary>How the station's AI voice links are spoken (the voice source and its voice) and rewritten (the chat service).</summary>
        Public Class AiVoiceLinkSettingsClass
            Public Enum VoiceSourceEnum
                None
                Azure
                ElevenLabs
                LocalTts
            End Enum

            Public Enum GptSourceEnum
                None
                OpenAi
            End Enum

            Public Property VoiceSource As VoiceSourceEnum
            ''' <summary>The speaking rate: 1 normal, 0 the voice's default.</summary>
            Public Property VoiceRate As Double = 1
            Public Property AzureVoiceReference As String = ""
            Public Property AzureVoiceStyle As String = ""
            Public Property ElevenLabsVoiceReference As String = ""
            Public Property LocalVoiceReference As String = ""
            Public Property GptSource As GptSourceEnum
            Public Property OpenAiApiKey As String = ""
            Public Property OpenAiModel As String = "gpt-4o-mini"
        End Class

        Public Property AiVoiceLink As New AiVoiceLinkSettingsClass
    End Class
End Namespace
