' Stand-in for Telerik's RadMenuSeparatorItem: a plain WPF separator.
Namespace Telerik.Windows.Controls
    Public Class RadMenuSeparatorItem
        Inherits Separator
    End Class
End Namespace
