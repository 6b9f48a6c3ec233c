' Negates an integer in both directions, so the source and target mirror each other: 5 shows as
' -5, and -5 is written back as 5. Anything CInt cannot convert, or whose negation overflows, such
' as Integer.MinValue, yields 0 instead of an error.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class NegateIntegerConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            Return 0 - CInt(value)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Try
            Return 0 - CInt(value)
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class
