' Stand-in for Telerik UI for WPF (not served): the sizes a ribbon button is shown in.
Namespace Telerik.Windows.Controls.RibbonView
    Public Enum ButtonSize
        Small
        Medium
        Large
    End Enum
End Namespace
