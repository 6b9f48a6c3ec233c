Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>What a station's enabler code allows: the station it names and its scheduling modes.</summary>
    Public Class StationEnablerCodeInfo
        Public Property StationName As String = ""
        Public Property SchedulePlus As Boolean
        Public Property MyriadDatabaseModeMyriadAvailable As Boolean
        Public Property MyriadDatabaseModeThirdPartyAvailable As Boolean
    End Class
End Namespace
