' Stand-in for Telerik UI for WPF (not served): a plain WPF tree view item.
Namespace Telerik.Windows.Controls
    Public Class RadTreeViewItem
        Inherits TreeViewItem
    End Class
End Namespace
