' Converts between a Color and a SolidColorBrush so a Color property can drive a Brush property.
' Nothing passes through unchanged, and ConvertBack reads the brush's colour, returning any other
' value as it came.
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ColorToSolidColorBrushConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return value
        End If

        ' Each call creates a new brush, so no brush instance is shared between targets.
        Return New SolidColorBrush(CType(value, Color))

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim brush As SolidColorBrush = TryCast(value, SolidColorBrush)

        If brush IsNot Nothing Then
            Return brush.Color
        End If

        Return value
    End Function
End Class
