' Stand-in for Telerik UI for WPF (not served): the ribbon control, a plain WPF items control holding its tabs, and its key tips switch.
Namespace Telerik.Windows.Controls
    Public Class RadRibbonView
        Inherits System.Windows.Controls.ItemsControl
    End Class
End Namespace

Namespace Telerik.Windows.Controls.RibbonView
    Public NotInheritable Class KeyTipService
        Private Sub New()
        End Sub

        Public Shared ReadOnly IsKeyTipsEnabledProperty As System.Windows.DependencyProperty =
            System.Windows.DependencyProperty.RegisterAttached("IsKeyTipsEnabled", GetType(Boolean), GetType(KeyTipService), New System.Windows.PropertyMetadata(True))

        Public Shared Sub SetIsKeyTipsEnabled(element As System.Windows.DependencyObject, value As Boolean)
            element.SetValue(IsKeyTipsEnabledProperty, value)
        End Sub

    End Class
End Namespace
