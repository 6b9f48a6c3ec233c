Namespace Driver
    ''' <summary>The program's shared services, found by the type asked for.</summary>
    Public NotInheritable Class Kernel
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Services As New ServiceCollection

        Public Class ServiceCollection
            Private ReadOnly _Services As New Dictionary(Of Type, Object) From {{GetType(IDialogService), New DialogService}}

            ''' <summary>The service of type T; Nothing when the program has none.</summary>
            Public Function GetService(Of T)() As T
                Dim service As Object = Nothing
                SyncLock _Services
                    _Services.TryGetValue(GetType(T), service)
                End SyncLock
                Return CType(service, T)
            End Function
        End Class
    End Class
End Namespace
