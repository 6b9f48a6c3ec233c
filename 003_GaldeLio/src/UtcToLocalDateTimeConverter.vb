' Shows UTC times in local time and writes local edits back as UTC. Both directions go through the
' value's ToString and DateTime.Parse, so DateTime values and date strings are handled alike.
' Nothing passes through, and unparsable input yields UnsetValue.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Public Class UtcToLocalDateTimeConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return Nothing
        Else
            Try
                ' SpecifyKind relabels the parsed time as UTC without shifting it, so ToLocalTime
                ' then applies the local offset; at UTC+2, 10:00 becomes 12:00.
                Dim parsedDateTime As DateTime = DateTime.SpecifyKind(DateTime.Parse(value.ToString), DateTimeKind.Utc)
                Return parsedDateTime.ToLocalTime
            Catch ex As Exception
                Return DependencyProperty.UnsetValue
            End Try
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing Then
            Return Nothing
        Else
            Try
                Dim returnDateTime As DateTime = DateTime.SpecifyKind(DateTime.Parse(value.ToString), DateTimeKind.Local)
                Return returnDateTime.ToUniversalTime
            Catch ex As Exception
                Return DependencyProperty.UnsetValue
            End Try
        End If
    End Function

End Class
