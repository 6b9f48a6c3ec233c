Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>An audio recorder of the engine; what it did is told through the engine's RecorderActionEvent.</summary>
    Partial Public Class MediaRecorderAudio
        Inherits MediaDeviceBase

        Public Class RecorderEventArgs
            Inherits EventArgs

            Public Enum ActionEnum
                Stopped
                Recorded
                Deleted
            End Enum

            Public Enum ActionSourceEnum
                RecorderUI
                Command
                HardwareInput
                User
            End Enum

            Public Property Action As ActionEnum
            Public Property ActionSource As ActionSourceEnum
            Public Property MediaItem As MediaItem
            ''' <summary>Set by a handler that has dealt with the action.</summary>
            Public Property Handled As Boolean
        End Class
    End Class

    Partial Public Class MediaEngine
        Public Event RecorderActionEvent(sender As MediaEngine, recorderDevice As MediaDeviceBase, e As MediaRecorderAudio.RecorderEventArgs)
    End Class
End Namespace
