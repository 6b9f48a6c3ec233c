' Stand-in for Telerik's RadGridView: a plain WPF data grid; the group panel, filtering and
' group expansion are not offered.
Namespace Telerik.Windows.Controls
    Public Class RadGridView
        Inherits DataGrid

        Public Property ShowGroupPanel As Boolean
        Public Property IsFilteringAllowed As Boolean
        Public Property AutoExpandGroups As Boolean

        ''' <summary>Raised, as Telerik's grid does, with the items added to and removed from the selection.</summary>
        Public Shadows Event SelectionChanged As EventHandler(Of SelectionChangeEventArgs)

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            RaiseEvent SelectionChanged(Me, New SelectionChangeEventArgs(e.AddedItems, e.RemovedItems))
        End Sub
    End Class
End Namespace
