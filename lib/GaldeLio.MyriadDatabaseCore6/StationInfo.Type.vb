Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class StationInfo
        ''' <summary>What a station is, which decides how the playout program opens it.</summary>
        Public Enum StationTypeEnum
            PlayoutFull = 1
            PlayoutSplitteSimpel
            SplitPlayer
            Splits
            Model
            Main = 7
            StationMecc
            Studio
            FM
            Media = 12
            LAM
            PlayoutFex
            ''' <summary>The playout station, by the other names the program gives it: one value, so that each opens it.</summary>
            Playout = PlayoutFull
            Standard = PlayoutFull
            Automation = PlayoutFull
        End Enum

        Public Property StationType As StationTypeEnum = StationTypeEnum.Playout
        ''' <summary>Whether the station may be opened.</summary>
        Public Property IsEnabled As Boolean = True
    End Class
End Namespace
