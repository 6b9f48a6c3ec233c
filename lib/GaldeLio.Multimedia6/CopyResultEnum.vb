Namespace GaldeLio.Multimedia6
    ''' <summary>How an audio copy or scan ended.</summary>
    Public Enum CopyResultEnum
        Successful
        UserCancelled
        Failed
        success = Successful
        succeeded = Successful
    End Enum

    ''' <summary>What an audio copy writes: the destination's format.</summary>
    Public Class CopyAudioFileParams
        Public Property DestinationFormat As MyriadMediaEngineCore6.AudioFormat
    End Class
End Namespace
