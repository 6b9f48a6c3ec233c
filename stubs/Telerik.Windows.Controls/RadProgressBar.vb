' Stand-in for Telerik UI for WPF (not served): a plain WPF progress bar.
Namespace Telerik.Windows.Controls
    Public Class RadProgressBar
        Inherits ProgressBar
    End Class
End Namespace
