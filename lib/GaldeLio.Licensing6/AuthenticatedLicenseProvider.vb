Imports GaldeLio.Licensing6.Server

Namespace GaldeLio.Licensing6
    ''' <summary>
    ''' Asks the licence server for this application's licence, with the licence details the
    ''' application holds (passed on as they are) and, when one is entered, a licence key.
    ''' </summary>
    Public Class AuthenticatedLicenseProvider
        Private ReadOnly _LicenseDetails As String
        Private ReadOnly _LegacyProductName As String

        Public Sub New(licenseDetails As String, legacyProductName As String)
            _LicenseDetails = licenseDetails
            _LegacyProductName = legacyProductName
        End Sub

        Public Function AuthenticateAsync(productId As Integer, assemblyName As String, licenseKey As String, applicationData As String) As Task(Of LicenseServerResponse)
            Return LicenseServer.RequestLicenseAsync(New LicenseServerRequest With {
                .LicenseDetails = _LicenseDetails,
                .LegacyProductName = _LegacyProductName,
                .ProductId = productId,
                .AssemblyName = assemblyName,
                .LicenseKey = licenseKey,
                .ApplicationData = applicationData})
        End Function
    End Class
End Namespace
