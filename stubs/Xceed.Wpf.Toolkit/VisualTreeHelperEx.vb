' Stand-in for the Xceed toolkit's visual tree helper (the toolkit is not served): the first
' ancestor of an element that is of a type.
Imports System.Windows
Imports System.Windows.Media

Namespace Xceed.Wpf.Toolkit.Core.Utilities
    Public NotInheritable Class VisualTreeHelperEx
        Private Sub New()
        End Sub

        Public Shared Function FindAncestorByType(Of T As DependencyObject)(element As DependencyObject) As T
            Dim current = element
            While current IsNot Nothing
                If TypeOf current Is T Then Return DirectCast(current, T)
                current = If(TypeOf current Is Visual OrElse TypeOf current Is Media3D.Visual3D, VisualTreeHelper.GetParent(current), LogicalTreeHelper.GetParent(current))
            End While
            Return Nothing
        End Function
    End Class
End Namespace
