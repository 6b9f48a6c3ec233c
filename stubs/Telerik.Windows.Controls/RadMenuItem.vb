' Stand-in for Telerik's RadMenuItem: a plain WPF menu item.
Namespace Telerik.Windows.Controls
    Public Class RadMenuItem
        Inherits MenuItem
    End Class
End Namespace
