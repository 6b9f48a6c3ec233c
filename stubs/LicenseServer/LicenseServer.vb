' Stand-in for the maker's licence server, which can't be had here. It always refuses: no
' licence, evaluation or key is ever granted, so a licence check asked through it fails.
Imports System.Net

Namespace GaldeLio.Licensing6.Server
    ''' <summary>What the licence manager sends: the application's licence details and product.</summary>
    Public Class LicenseServerRequest
        Public Property LicenseDetails As String
        Public Property LegacyProductName As String
        Public Property ProductId As Integer
        Public Property AssemblyName As String
        Public Property LicenseKey As String
        Public Property ApplicationData As String
    End Class

    ''' <summary>The server's answer: an HTTP status and its text, and the licence when one is granted.</summary>
    Public Class LicenseServerResponse
        Public Property StatusCode As HttpStatusCode
        Public Property Content As String
        Public Property FeaturesCode As String = ""
        Public Property LicenseName As String = ""
        Public Property PSQUID As String = ""
        Public Property IsSiteLicense As Boolean
        Public Property IsEvaluationLicense As Boolean
        Public Property EvaluationFreeRunDays As Integer
        Public Property EvaluationThisRunExpiryDateUtc As Date?
        Public Property ExpiryDateUtc As Date?
    End Class

    Public NotInheritable Class LicenseServer
        Private Sub New()
        End Sub

        Public Shared Function RequestLicenseAsync(request As LicenseServerRequest) As Task(Of LicenseServerResponse)
            Return Task.FromResult(New LicenseServerResponse With {
                .StatusCode = HttpStatusCode.Forbidden,
                .Content = $"No licence for product {request.ProductId} is available to this computer."})
        End Function
    End Class
End Namespace
