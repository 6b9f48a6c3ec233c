Namespace GaldeLio.SmoothStream6
    ''' <summary>What the library's audio recorders share: how a recording into a file is started.</summary>
    Public Class AudioRecorderBase
        Public Class RecordFileParams
            ''' <summary>PlayoutPlayer: the recording starts as the playout's recorder is asked for it.</summary>
            Public Enum StartModeEnum
                PlayoutPlayer
            End Enum
        End Class
    End Class
End Namespace
