' Stand-in for Telerik UI for WPF (not served): a plain WPF button.
Namespace Telerik.Windows.Controls
    Public Class RadButton
        Inherits Button
    End Class
End Namespace
