Namespace GaldeLio.Multimedia6
    ''' <summary>Copies and scans audio files through NAudio.</summary>
    Public Class CopyAudioFileNAudio
        Inherits CopyAudioFileBase
    End Class
End Namespace
