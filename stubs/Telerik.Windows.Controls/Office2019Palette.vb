' Stand-in for Telerik's Office2019 theme palette: the colours of its dark variant that the
' programs read.
Imports System.Windows.Media

Namespace Telerik.Windows.Controls
    Public Class Office2019Palette
        Public Shared ReadOnly Property Palette As New Office2019Palette

        Public Property MainBackgroundColor As Color = Color.FromRgb(&H26, &H26, &H26)
        Public Property MainForegroundColor As Color = Colors.White
        Public Property AlternativeBackgroundColor As Color = Color.FromRgb(&H33, &H33, &H33)
        Public Property AccentBackgroundColor As Color = Color.FromRgb(&H2B, &H57, &H9A)
        Public Property ReadOnlyBackgroundColor As Color = Color.FromRgb(&H3C, &H3C, &H3C)
    End Class
End Namespace
