' Stand-in for Telerik's RadMenuItem: its Click hands Telerik's routed event arguments.
Namespace Telerik.Windows.Controls
    Partial Public Class RadMenuItem
        Public Shadows Event Click(sender As Object, e As Telerik.Windows.RadRoutedEventArgs)

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            RaiseEvent Click(Me, New Telerik.Windows.RadRoutedEventArgs(MenuItem.ClickEvent, Me))
        End Sub
    End Class
End Namespace
