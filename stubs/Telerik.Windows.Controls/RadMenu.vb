' Stand-in for Telerik's RadMenu: a plain WPF menu.
Namespace Telerik.Windows.Controls
    Public Class RadMenu
        Inherits Menu

        Public Property IsFocusable As Boolean = True
    End Class
End Namespace
