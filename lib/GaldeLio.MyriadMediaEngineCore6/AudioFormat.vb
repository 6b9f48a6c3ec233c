Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>The audio file formats media items are stored in; the name is the file extension.</summary>
    Partial Public Class AudioFormat
        Public Enum FormatTypeEnum
            wav = 0
            MPEGAudio = 1
            mp3 = MPEGAudio
            rad = 2
            mp2
            ogg
            opus
            Unknown
        End Enum

        Public Property FormatType As FormatTypeEnum

        Public Function GetCopy() As AudioFormat
            Return DirectCast(MemberwiseClone(), AudioFormat)
        End Function
    End Class
End Namespace
