' Stand-in for the PSQ audio editor ActiveX control's Windows Forms host: a plain control raising the control's events, whose editor does nothing (there is no COM here).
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
    End Class
End Namespace
