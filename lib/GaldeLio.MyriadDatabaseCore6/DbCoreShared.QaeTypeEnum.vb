Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public NotInheritable Class DbCoreShared
        ''' <summary>What an item of a station's audio engine is: an item of the log, or an advert break the station's splits play their own breaks in.</summary>
        Public Enum QaeTypeEnum
            LogItem
            SplitBreak
        End Enum
    End Class
End Namespace
