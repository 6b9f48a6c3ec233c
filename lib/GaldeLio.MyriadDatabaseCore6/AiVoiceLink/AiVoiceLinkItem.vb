Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>An AI voice link: the log item it stands for and the sections of script it is spoken from.</summary>
    Public Class AiVoiceLinkItem
        Public ReadOnly Property LogItem As LogItem
        Public Property Sections As New List(Of AiVoiceLinkSection)

        Sub New(logItem As LogItem)
            Me.LogItem = logItem
        End Sub

        ''' <summary>The whole script: the sections' texts, one after the other.</summary>
        Public Function GetScriptText() As String
            Return String.Join(" ", Sections.Select(Function(s) s.ScriptText).Where(Function(t) Not String.IsNullOrWhiteSpace(t)))
        End Function
    End Class

    ''' <summary>A section of an AI voice link's script, with the voice (reference and name) and rate it is spoken in; no voice means the station's.</summary>
    Public Class AiVoiceLinkSection
        Public Property ScriptText As String = ""
        Public Property VoiceReference As String = ""
        Public Property VoiceName As String = ""
        Public Property VoiceRate As Double?

        Sub New(scriptText As String)
            Me.ScriptText = scriptText
        End Sub

        Sub New(voiceReference As String, voiceName As String, voiceRate As Double?)
            Me.VoiceReference = voiceReference
            Me.VoiceName = voiceName
            Me.VoiceRate = voiceRate
        End Sub
    End Class
End Namespace
