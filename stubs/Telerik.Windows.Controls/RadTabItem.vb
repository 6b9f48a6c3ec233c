' Stand-in for Telerik UI for WPF (not served): a plain WPF tab item.
Namespace Telerik.Windows.Controls
    Public Class RadTabItem
        Inherits TabItem
    End Class
End Namespace
