' Stand-in for the PSQ audio editor ActiveX control's Windows Forms host: a plain control with the control's events and transport, whose editor (AudioEditor2) holds no audio (there is no COM here).
Namespace AxPSqAUDIOEDITOR2Lib
    Public Class _IAudioEditor2Events_BlockOperationEvent
        Public percent As Integer

        Public Sub New(percent As Integer)
            Me.percent = percent
        End Sub
    End Class

    Public Class _IAudioEditor2Events_MeterEvent
        Public levelLeft As Integer
        Public levelRight As Integer

        Public Sub New(levelLeft As Integer, levelRight As Integer)
            Me.levelLeft = levelLeft
            Me.levelRight = levelRight
        End Sub
    End Class

    Public Class AxAudioEditor2
        Inherits System.Windows.Forms.Control

        Public Event BlockOperation(sender As Object, e As _IAudioEditor2Events_BlockOperationEvent)
        Public Event EditorDoubleClick(sender As Object, e As EventArgs)
        Public Event EndOperation(sender As Object, e As EventArgs)
        Public Event EndPlay(sender As Object, e As EventArgs)
        Public Event VUMeter(sender As Object, e As _IAudioEditor2Events_MeterEvent)

        ''' <summary>The control's editor object.</summary>
        Public ReadOnly Property Editor As New PSqAUDIOEDITOR2Lib.AudioEditor2

        Public Overridable Sub Play(playType As PSqAUDIOEDITOR2Lib.PlayTypeConstants)
        End Sub

        Public Overridable Sub Pause()
        End Sub

        Public Overridable Sub [Continue]()
        End Sub

        ''' <summary>Ends playing (or recording); the control then reports the end of play.</summary>
        Public Overridable Sub [Stop]()
            RaiseEvent EndPlay(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
