Namespace GaldeLio.Common6
    ''' <summary>Runs work on the application's UI thread; on that thread, or with no application, it runs at once.</summary>
    Public NotInheritable Class DispatchService
        Private Sub New()
        End Sub

        Public Shared Sub Invoke(action As Action)
            Dim dispatcher = System.Windows.Application.Current?.Dispatcher
            If dispatcher Is Nothing OrElse dispatcher.CheckAccess Then
                action()
            Else
                dispatcher.Invoke(action)
            End If
        End Sub
    End Class
End Namespace
