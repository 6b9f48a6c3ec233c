Namespace GaldeLio.Licensing6
    ''' <summary>
    ''' Asks the application to describe a features code: the handler fills LicenseTypeInfo and
    ''' Features.
    ''' </summary>
    Public Class RequestFeaturesEventArgs
        Inherits EventArgs

        Public Sub New(featuresCode As String, licenseType As LicenseTypeEnum)
            Me.FeaturesCode = featuresCode
            Me.LicenseType = licenseType
        End Sub

        Public ReadOnly Property FeaturesCode As String
        Public ReadOnly Property LicenseType As LicenseTypeEnum
        Public Property LicenseTypeInfo As String = ""
        Public Property Features As String = ""
    End Class
End Namespace
