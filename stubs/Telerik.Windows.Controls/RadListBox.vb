' Stand-in for Telerik's RadListBox: a plain WPF list box.
Namespace Telerik.Windows.Controls
    Public Class RadListBox
        Inherits ListBox
    End Class
End Namespace
