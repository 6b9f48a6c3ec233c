' Two converters for numeric bindings. One reports whether a number is non-zero. The other reports
' whether a number equals the numeric binding parameter, and writes the parameter back when the
' bound control becomes True. Non-numeric input yields UnsetValue, so the target keeps its
' default.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class NumberHasValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If IsNumeric(value) Then
            ' Compared as Double, so 0, 0.0 and "0" all give False, and any other number gives
            ' True.
            If CDbl(value) = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Public Class NumberEqualsValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If IsNumeric(parameter) Then
            ' Both sides become Double before Equals, so value 2 with parameter "2" gives True,
            ' and 2.5 with "2" gives False.
            Dim param As Double = CDbl(parameter)

            If IsNumeric(value) Then
                Return CDbl(value).Equals(param)
            Else
                Return DependencyProperty.UnsetValue
            End If

        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

    ''' <summary>
    ''' When the value is True, the parameter is written back. Any other Boolean writes nothing, so
    ''' radio buttons can share one numeric property.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If Not value.Equals(True) Then
            Return Binding.DoNothing
        Else
            ' The parameter goes back in its own type, for example the string "2" from XAML, not
            ' the Double used in Convert.
            Return parameter
        End If
    End Function
End Class
