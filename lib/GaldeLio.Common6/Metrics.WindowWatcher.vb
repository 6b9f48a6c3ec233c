Namespace GaldeLio.Common6
    Partial Public Class Metrics
        ''' <summary>Tracks a window's opening and how the user closed it.</summary>
        Public Class WindowWatcher
            Private ReadOnly _Watcher As ObjectWatcher

            Sub New(window As System.Windows.Window)
                _Watcher = New ObjectWatcher(window)
                _Watcher.TrackEvent("Opened")
            End Sub
        End Class
    End Class
End Namespace
