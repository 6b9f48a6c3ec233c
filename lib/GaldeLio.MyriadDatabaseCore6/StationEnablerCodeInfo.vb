Namespace GaldeLio.MyriadDatabaseCore6.Stations
    ''' <summary>What a station's enabler code allows: the station it names, its scheduling modes, OCP connections and split breaks and groups.</summary>
    Public Class StationEnablerCodeInfo
        Public Property StationName As String = ""
        Public Property SchedulePlus As Boolean
        Public Property MyriadDatabaseModeMyriadAvailable As Boolean
        Public Property MyriadDatabaseModeThirdPartyAvailable As Boolean
        ''' <summary>Whether the station may connect to OCP station managers.</summary>
        Public Property Ocp As Boolean
        ''' <summary>Whether the station's split player may play split breaks, and split groups.</summary>
        Public Property SplitBreaks As Boolean
        Public Property SplitGroups As Boolean
    End Class
End Namespace
