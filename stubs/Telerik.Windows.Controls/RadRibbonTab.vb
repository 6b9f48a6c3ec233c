' Stand-in for Telerik UI for WPF (not served): a ribbon tab, a plain WPF headered items control holding its groups.
Namespace Telerik.Windows.Controls
    Public Class RadRibbonTab
        Inherits HeaderedItemsControl

        Public Property IsSelected As Boolean
    End Class
End Namespace
