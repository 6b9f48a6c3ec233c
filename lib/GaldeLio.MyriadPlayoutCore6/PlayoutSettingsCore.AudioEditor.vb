Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        ''' <summary>Where the audio editors keep their temporary files (element audioEditor).</summary>
        Public ReadOnly Property AudioEditor As New AudioEditorSettings

        Public Class AudioEditorSettings
            ''' <summary>Use TemporaryFilesPath instead of the system's temporary folder.</summary>
            Public Property UseTemporaryFilesPath As Boolean
            Public Property TemporaryFilesPath As String = ""
        End Class
    End Class
End Namespace
