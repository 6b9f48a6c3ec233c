' Stand-in for Telerik UI for WPF (not served): a plain WPF tree view item that knows the item above it.
Namespace Telerik.Windows.Controls
    Public Class RadTreeViewItem
        Inherits TreeViewItem

        Public ReadOnly Property ParentItem As RadTreeViewItem
            Get
                Return TryCast(ItemsControl.ItemsControlFromItemContainer(Me), RadTreeViewItem)
            End Get
        End Property

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New RadTreeViewItem
        End Function
    End Class
End Namespace
