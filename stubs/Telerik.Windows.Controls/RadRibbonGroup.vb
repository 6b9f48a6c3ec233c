' Stand-in for Telerik UI for WPF (not served): a ribbon group, a plain WPF headered items control; its size variants are only kept.
Namespace Telerik.Windows.Controls
    Public Class RadRibbonGroup
        Inherits HeaderedItemsControl

        Public ReadOnly Property Variants As New System.Collections.Generic.List(Of Object)
    End Class
End Namespace
