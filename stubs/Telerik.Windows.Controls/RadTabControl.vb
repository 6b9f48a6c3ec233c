' Stand-in for Telerik UI for WPF (not served): a plain WPF tab control.
Namespace Telerik.Windows.Controls
    Public Class RadTabControl
        Inherits TabControl
    End Class
End Namespace
