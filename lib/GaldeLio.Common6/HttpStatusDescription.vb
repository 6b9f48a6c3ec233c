Imports System.Net

Namespace GaldeLio.Common6
    ''' <summary>A failed web request told in words: its status (number and name) and what the server answered.</summary>
    Public NotInheritable Class HttpStatusDescription
        Private Sub New()
        End Sub

        Public Shared Function GetDescription(content As String, status As HttpStatusCode?) As String
            Dim statusText = If(status.HasValue, $"HTTP {CInt(status.Value)} ({status.Value})", "No HTTP status")
            Return If(String.IsNullOrWhiteSpace(content), statusText, $"{statusText}: {content}")
        End Function
    End Class
End Namespace
