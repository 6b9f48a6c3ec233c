Namespace GaldeLio.Common6
    Partial Public Class WaitCursor
        ''' <summary>Shows the wait cursor over the owner (a window) until disposed: the program's cursor is overridden, the owner's with it.</summary>
        Public Sub New(owner As Object)
            Me.New()
        End Sub
    End Class
End Namespace
