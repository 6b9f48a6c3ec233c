Namespace GaldeLio.Common6.UI
    Partial Public Class SplashScreen
        ''' <summary>Hides the splash while a window of its own (e.g. the setup wizard) is shown.</summary>
        Public Sub MakeInvisible()
            Dialog.Dispatcher.Invoke(Sub() Dialog.Hide())
        End Sub

        Public Sub MakeVisible()
            Dialog.Dispatcher.Invoke(Sub() Dialog.Show())
        End Sub
    End Class
End Namespace
