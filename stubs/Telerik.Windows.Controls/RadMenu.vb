' Stand-in for Telerik's RadMenu: a plain WPF menu.
Namespace Telerik.Windows.Controls
    Public Class RadMenu
        Inherits Menu
    End Class
End Namespace
