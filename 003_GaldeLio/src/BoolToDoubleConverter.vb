' Turns a Boolean into a Double for one-way bindings. True gives the binding parameter as a Double
' and False gives 0. A value or parameter that cannot be converted gives UnsetValue, so the target
' keeps its default.
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Boolean), GetType(Double))>
Public Class BoolToDoubleConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' VB's If only evaluates the chosen branch, so the parameter is read only for True;
            ' with parameter 2, True gives 2.0 and False gives 0.0.
            Return If(CBool(value), System.Convert.ToDouble(parameter), CDbl(0))
        Catch
            Return DependencyProperty.UnsetValue
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
