' Turns blank strings into Nothing for a binding, so empty or whitespace-only text reaches the
' target as null. Other strings and non-string values pass through unchanged.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class EmptyStringToNullConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If TypeOf value Is String Then
            Dim stringValue As String = CStr(value)
            ' Whitespace counts as blank: "   " becomes Nothing, while " a " is returned with its
            ' spaces intact.
            If String.IsNullOrWhiteSpace(stringValue) Then
                Return Nothing
            Else
                Return stringValue
            End If
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
