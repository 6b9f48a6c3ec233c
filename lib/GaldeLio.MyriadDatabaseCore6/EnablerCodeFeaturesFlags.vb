Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Features a station's enabler code switches on (setting Station.EnablerFeatures).</summary>
    <Flags>
    Public Enum EnablerCodeFeaturesFlags
        ''' <summary>
        ''' Each feature is its own bit, so codes combine with Or; for example, SchedulePlus Or
        ''' SplitBreaks is 258.
        ''' </summary>
        None = 0
        RecordCodes = 1
        SchedulePlus = 2
        DatabaseModeMyriad = 4
        DatabaseModeThirdParty = 8
        PlayoutRemotePro = 16
        AnywherePro = 32
        AnywherePlus = 64
        Ocp = 128
        ''' <summary>
        ''' SplitBreaks and SplitGroups are separate bits, so either can be switched on alone.
        ''' </summary>
        SplitBreaks = 256
        SplitGroups = 512
        SingleStationLogsWindow = 1024
    End Enum
End Namespace
