Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Which playout system a Myriad database serves.</summary>
    Public Enum DatabasePlayoutModeEnum
        Myriad6 = 0
        ThirdParty = 1
        UseDatabaseForAllMediaData = Myriad6
        UseMetadataInSourceFiles = ThirdParty
        AllowDynamicEditing = 2
        MyriadPlayout = Myriad6
    End Enum
End Namespace
