Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Features a station's enabler code switches on (setting Station.EnablerFeatures).</summary>
    <Flags>
    Public Enum EnablerCodeFeaturesFlags
        None = 0
        RecordCodes = 1
    End Enum
End Namespace
