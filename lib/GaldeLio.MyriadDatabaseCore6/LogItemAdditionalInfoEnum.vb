Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Which details are read with a station's log items: with All, the media item each one plays.</summary>
    <Flags>
    Public Enum LogItemAdditionalInfoEnum
        None = 0
        All = 1
    End Enum
End Namespace
