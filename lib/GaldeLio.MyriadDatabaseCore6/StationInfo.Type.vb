Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class StationInfo
        ''' <summary>What a station is, which decides how the playout program opens it.</summary>
        Public Enum StationTypeEnum
            Playout
            PlayoutFull
            PlayoutSplitteSimpel
            SplitPlayer
            Splits
            Model
            Standard
            Main
            StationMecc
            Studio
            FM
            Automation
            Media
            LAM
            PlayoutFex
        End Enum

        Public Property StationType As StationTypeEnum = StationTypeEnum.Playout
        ''' <summary>Whether the station may be opened.</summary>
        Public Property IsEnabled As Boolean = True
    End Class
End Namespace
