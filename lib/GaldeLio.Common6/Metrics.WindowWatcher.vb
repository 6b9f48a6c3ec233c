Imports System.Windows

Namespace GaldeLio.Common6
    Partial Public Class Metrics
        ''' <summary>Tracks how a dialog window is left: with OK or with Cancel.</summary>
        Public Class WindowWatcher
            Inherits ObjectWatcher

            Sub New(window As Window)
                MyBase.New(window)
            End Sub

            Public Sub UserClickedOk()
                TrackEvent("UserClickedOk")
            End Sub

            Public Sub UserClickedCancel()
                TrackEvent("UserClickedCancel")
            End Sub
        End Class
    End Class
End Namespace
