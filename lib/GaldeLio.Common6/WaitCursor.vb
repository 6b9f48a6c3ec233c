Imports System.Windows.Input

Namespace GaldeLio.Common6
    ''' <summary>Shows the wait cursor until disposed, then the cursor shown before.</summary>
    Public Class WaitCursor
        Implements IDisposable

        Private ReadOnly _PreviousCursor As Cursor

        Public Sub New()
            _PreviousCursor = Mouse.OverrideCursor
            Mouse.OverrideCursor = Cursors.Wait
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Mouse.OverrideCursor = _PreviousCursor
        End Sub
    End Class
End Namespace
