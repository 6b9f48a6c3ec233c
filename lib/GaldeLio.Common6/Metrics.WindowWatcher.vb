Imports System.Windows

Namespace GaldeLio.Common6
    Partial Public Class Metrics
        ''' <summary>Tracks a window's opening and how the user left it: with OK or with Cancel.</summary>
        Public Class WindowWatcher
            Inherits ObjectWatcher

            Sub New(window As Window)
                MyBase.New(window)
                TrackEvent("Opened")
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
