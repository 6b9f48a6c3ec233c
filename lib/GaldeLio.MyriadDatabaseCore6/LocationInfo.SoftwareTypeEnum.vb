Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LocationInfo
        ''' <summary>
        ''' The kind of program at a location. Where the programs name one kind two ways, both names
        ''' stand for it, so a value stored under one is read under the other.
        ''' </summary>
        Public Enum SoftwareTypeEnum
            Unset = 0
            Playout = 1
            MyriadPlayout = Playout
            QAE = 2
            QAEServer = 3
            Remote = 4
            Sync = 5
            MyriadLocalSync = Sync
            Myriad6UpgradeUtility = 6
        End Enum
    End Class
End Namespace
