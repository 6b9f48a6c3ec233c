Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaRecorderAudio
        ''' <summary>Where the recorder is: free to take a recording, or holding one whose source has stopped or paused.</summary>
        Public Enum StatusEnum
            Idle
            Available
            SourceStopped
            SourcePaused
        End Enum

        Public Property Status As StatusEnum = StatusEnum.Idle
        ''' <summary>The item being recorded; Nothing when none is.</summary>
        Public Property MediaItem As MediaItem

        Public ReadOnly Property MediaId As Integer?
            Get
                Return MediaItem?.MediaId
            End Get
        End Property
    End Class
End Namespace
