' Reports whether a bound value is present. Any non-Nothing value gives True, including an empty
' string or zero, and only Nothing gives False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class ObjectHasValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return value IsNot Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
