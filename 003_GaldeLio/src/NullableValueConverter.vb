' Passes values to the target unchanged, but on the way back turns Nothing, or any value whose
' ToString is empty, into Nothing. This way an emptied text field writes Nothing to the source.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class NullableValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Only empty text counts; a single space is passed back as it is.
        If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString) Then
            Return Nothing
        Else
            Return value
        End If
    End Function
End Class
