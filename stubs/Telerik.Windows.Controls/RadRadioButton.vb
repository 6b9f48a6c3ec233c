' Stand-in for Telerik's RadRadioButton: a plain WPF RadioButton.
Namespace Telerik.Windows.Controls
    Public Class RadRadioButton
        Inherits RadioButton
    End Class
End Namespace
