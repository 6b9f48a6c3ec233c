Imports System.Windows.Input

Namespace GaldeLio.Common6
    Partial Public Class WaitCursor
        Private _DisableCursorOverride As Boolean

        ''' <summary>True puts the cursor back while the wait goes on (e.g. for a message box); False shows the wait cursor again.</summary>
        Public Property DisableCursorOverride As Boolean
            Get
                Return _DisableCursorOverride
            End Get
            Set(value As Boolean)
                _DisableCursorOverride = value
                Mouse.OverrideCursor = If(value, _PreviousCursor, Cursors.Wait)
            End Set
        End Property
    End Class
End Namespace
