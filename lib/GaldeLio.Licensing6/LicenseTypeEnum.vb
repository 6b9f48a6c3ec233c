Namespace GaldeLio.Licensing6
    ''' <summary>The kind of licence the licence manager holds.</summary>
    Public Enum LicenseTypeEnum
        NoSuitableLicense
        AuthenticatedLicense
        SiteLicense
        EvaluationLicense
    End Enum
End Namespace
