Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class StationSettings
        ''' <summary>The station's part in a split network, and where its split master is.</summary>
        Partial Public Class SplitSettingsClass
            Public Enum SplitTypeEnum
                None
                LocalMaster
                Master
                RemoteMaster
                HardwareSFNConnection
                SoftwareSFNConnection
            End Enum

            Public Property SplitType As SplitTypeEnum
            ''' <summary>The split master's computer, or "host/profile" where profiles are used as service address suffixes.</summary>
            Public Property MasterComputerAddress As String = ""
            ''' <summary>The reference that the master and its split stations share.</summary>
            Public Property ExternalReference As String = ""
            Public Property ConnectToSplitMaster As Boolean
        End Class
    End Class
End Namespace
