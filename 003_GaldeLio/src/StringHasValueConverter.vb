' Two one-way string tests that are exact opposites. StringHasValueConverter gives True only for a
' string with at least one non-whitespace character. StringIsNullOrWhiteSpaceConverter gives True
' for Nothing, blank strings and any non-string value.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class StringHasValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Non-strings, including Nothing and numbers, count as having no value, so 5 gives False.
        If TypeOf value Is String Then
            Return If(String.IsNullOrWhiteSpace(value), False, True)
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

Public Class StringIsNullOrWhiteSpaceConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Mirrors the check above: a non-string such as 5 or Nothing counts as blank and gives
        ' True.
        If TypeOf value Is String Then
            Return String.IsNullOrWhiteSpace(value)
        Else
            Return True
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
