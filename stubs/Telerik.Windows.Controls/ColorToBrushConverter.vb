' Stand-in for Telerik UI for WPF (not served): the converter that shows a colour as a solid brush.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Telerik.Windows.Controls
    Public Class ColorToBrushConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return If(TypeOf value Is Color, New SolidColorBrush(DirectCast(value, Color)), Nothing)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return TryCast(value, SolidColorBrush)?.Color
        End Function
    End Class
End Namespace
