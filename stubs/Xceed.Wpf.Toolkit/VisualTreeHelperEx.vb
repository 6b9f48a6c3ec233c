' Stand-in for Xceed.Wpf.Toolkit.Core.Utilities.VisualTreeHelperEx (the Xceed toolkit is not served):
' the nearest visual ancestor of a type, as the program finds the tab a drag is over.
Namespace Xceed.Wpf.Toolkit.Core.Utilities
    Public NotInheritable Class VisualTreeHelperEx
        Private Sub New()
        End Sub

        ''' <summary>The element itself or its nearest visual ancestor that is a T; Nothing when there is none.</summary>
        Public Shared Function FindAncestorByType(Of T As Windows.DependencyObject)(element As Windows.DependencyObject) As T
            While element IsNot Nothing
                If TypeOf element Is T Then Return CType(element, T)
                element = If(TypeOf element Is Windows.Media.Visual OrElse TypeOf element Is Windows.Media.Media3D.Visual3D, Windows.Media.VisualTreeHelper.GetParent(element), Nothing)
            End While
            Return Nothing
        End Function
    End Class
End Namespace
