Namespace GaldeLio.Licensing6
    ''' <summary>Raised after the licence server has granted a newly entered licence key.</summary>
    Public Class LicenseInstalledEventArgs
        Inherits EventArgs

        Public Sub New(featuresCode As String)
            Me.FeaturesCode = featuresCode
        End Sub

        Public ReadOnly Property FeaturesCode As String
    End Class
End Namespace
