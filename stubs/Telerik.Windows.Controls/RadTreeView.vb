' Stand-in for Telerik UI for WPF (not served): a plain WPF tree view that reports a change of its selected item as a selection change.
Namespace Telerik.Windows.Controls
    Public Class RadTreeView
        Inherits TreeView

        Public Event SelectionChanged As SelectionChangedEventHandler

        Protected Overrides Sub OnSelectedItemChanged(e As RoutedPropertyChangedEventArgs(Of Object))
            MyBase.OnSelectedItemChanged(e)
            Dim removed = If(e.OldValue Is Nothing, New Object() {}, {e.OldValue})
            Dim added = If(e.NewValue Is Nothing, New Object() {}, {e.NewValue})
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(Primitives.Selector.SelectionChangedEvent, removed, added))
        End Sub
    End Class
End Namespace
