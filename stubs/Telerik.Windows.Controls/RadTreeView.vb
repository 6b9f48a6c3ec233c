' Stand-in for Telerik UI for WPF (not served): a plain WPF tree view.
Namespace Telerik.Windows.Controls
    Public Class RadTreeView
        Inherits TreeView
    End Class
End Namespace
