Namespace Driver
    ''' <summary>The program's open windows, found by their title.</summary>
    Public NotInheritable Class WindowShared
        Private Sub New()
        End Sub

        ''' <summary>An open window of the program.</summary>
        Public Class WindowSharedHost
            Private ReadOnly _Window As Window

            Public Sub New(window As Window)
                _Window = window
            End Sub

            Public ReadOnly Property IsVisible As Boolean
                Get
                    Return _Window.Dispatcher.Invoke(Function() _Window.IsVisible)
                End Get
            End Property

            Public Sub Show()
                _Window.Dispatcher.Invoke(Sub()
                                              _Window.Show()
                                              _Window.Activate()
                                          End Sub)
            End Sub
        End Class

        ''' <summary>The open window with this title (visible or hidden); Nothing when there is none.</summary>
        Public Shared Function OpenWindow(title As String) As WindowSharedHost
            Dim app = System.Windows.Application.Current
            Dim window = app?.Dispatcher.Invoke(Function() app.Windows.OfType(Of Window).FirstOrDefault(Function(w) w.Title = title))
            Return If(window Is Nothing, Nothing, New WindowSharedHost(window))
        End Function

        ''' <summary>Shows and brings forward the open window with this title.</summary>
        Public Shared Sub ShowWindow(title As String)
            OpenWindow(title)?.Show()
        End Sub
    End Class
End Namespace
