Imports System.Windows.Input

Namespace GaldeLio.Common6
    ''' <summary>
    ''' Shows the wait cursor until disposed, then the cursor shown before. The cursor is held as an
    ''' Object so that the library's types load where WPF is missing.
    ''' </summary>
    Partial Public Class WaitCursor
        Implements IDisposable

        Private ReadOnly _PreviousCursor As Object

        Public Sub New()
            _PreviousCursor = Mouse.OverrideCursor
            Mouse.OverrideCursor = Cursors.Wait
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Mouse.OverrideCursor = CType(_PreviousCursor, Cursor)
        End Sub
    End Class
End Namespace
