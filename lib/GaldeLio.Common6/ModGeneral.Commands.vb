Imports System.Globalization

Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        ''' <summary>
        ''' A date and time given in a command: ISO 8601 (2024-05-01T14:00) or the invariant form,
        ''' else the current culture's; Date.MinValue when it is neither.
        ''' </summary>
        Public Function ParseDate(text As String) As Date
            Dim value As Date
            If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, value) OrElse
               Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, value) Then Return value
            Return Date.MinValue
        End Function
    End Module
End Namespace
