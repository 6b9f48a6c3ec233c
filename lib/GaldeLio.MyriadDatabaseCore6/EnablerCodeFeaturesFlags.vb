Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Features a station's enabler code switches on (setting Station.EnablerFeatures).</summary>
    <Flags>
    Public Enum EnablerCodeFeaturesFlags
        None = 0
        RecordCodes = 1
        SchedulePlus = 2
        DatabaseModeMyriad = 4
        DatabaseModeThirdParty = 8
        Ocp = 16
        SplitBreaks = 32
        SplitGroups = 64
    End Enum
End Namespace
