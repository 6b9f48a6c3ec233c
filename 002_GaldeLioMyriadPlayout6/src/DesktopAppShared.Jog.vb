Imports GaldeLio.MyriadPlayoutCore6.UI

''' <summary>Helpers the program's windows and devices share.</summary>
Partial Public Class DesktopAppShared
    ''' <summary>The active window when it can be jogged (an editor), for a jog wheel or shuttle ring; else Nothing.</summary>
    Public Shared Function GetJoggableItemAsync() As Task(Of IJogable)
        Dim app = System.Windows.Application.Current
        If app Is Nothing Then Return Task.FromResult(Of IJogable)(Nothing)
        Return app.Dispatcher.InvokeAsync(Function() TryCast(app.Windows.OfType(Of Window).FirstOrDefault(Function(w) w.IsActive), IJogable)).Task
    End Function
End Class
