Imports PSqAUDIOEDITOR2Lib

Namespace GaldeLio.MyriadAXWrappers
    ''' <summary>
    ''' The PSQ audio editor control, with the play modes the editors use and the state of its
    ''' transport (stopped, playing, paused), kept as it is driven.
    ''' </summary>
    Public Class PSQAudioEditorAx
        Inherits AxPSqAUDIOEDITOR2Lib.AxAudioEditor2

        ''' <summary>How the editor plays: all, not at all, the selected range, or to the next stop.</summary>
        Public Enum PlayModeEnum
            Play
            PlayOff
            AeRangePlay
            PlayAndStop
        End Enum

        Public Enum PSQAudioEditorStatus
            stopped
            playing
            paused
            recording
        End Enum

        Public ReadOnly Property Status As PSQAudioEditorStatus = PSQAudioEditorStatus.stopped

        Public Overrides Sub Play(playType As PlayTypeConstants)
            MyBase.Play(playType)
            _Status = PSQAudioEditorStatus.playing
        End Sub

        Public Overrides Sub Pause()
            MyBase.Pause()
            If _Status = PSQAudioEditorStatus.playing Then _Status = PSQAudioEditorStatus.paused
        End Sub

        Public Overrides Sub [Continue]()
            MyBase.Continue()
            If _Status = PSQAudioEditorStatus.paused Then _Status = PSQAudioEditorStatus.playing
        End Sub

        Public Overrides Sub [Stop]()
            _Status = PSQAudioEditorStatus.stopped
            MyBase.Stop()
        End Sub

        ''' <summary>Selects all the audio in the editor.</summary>
        Public Sub SelectAll()
            With Editor.Position
                .StartSelect = 0
                .EndSelect = .TotalSamples
                .Selected = .TotalSamples > 0
            End With
        End Sub

        ''' <summary>The length of the audio in the editor.</summary>
        Public Function GetTotalLength() As TimeSpan
            If Editor.FileInfo.Frequency <= 0 Then Return TimeSpan.Zero
            Return TimeSpan.FromSeconds(Editor.Position.TotalSamples / Editor.FileInfo.Frequency)
        End Function
    End Class
End Namespace
