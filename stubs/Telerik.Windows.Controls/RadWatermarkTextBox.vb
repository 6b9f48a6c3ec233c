' Stand-in for Telerik's RadWatermarkTextBox: a plain WPF TextBox whose watermark is kept, not drawn.
Namespace Telerik.Windows.Controls
    Public Class RadWatermarkTextBox
        Inherits TextBox

        Public Property WatermarkContent As Object
    End Class
End Namespace
