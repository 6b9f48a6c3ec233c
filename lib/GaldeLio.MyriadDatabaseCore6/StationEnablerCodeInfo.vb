Namespace GaldeLio.MyriadDatabaseCore6.Stations
    ''' <summary>What a station's enabler code allows: the station it names, its scheduling modes, OCP connections and split breaks and groups.</summary>
    Public Class StationEnablerCodeInfo
        Public Property StationName As String = ""
        Public Property SchedulePlus As Boolean
        Public Property MyriadDatabaseModeMyriadAvailable As Boolean
        Public Property MyriadDatabaseModeThirdPartyAvailable As Boolean
        ''' <summary>Remote programs (playout remote, Anywhere) and the OCP connection the code allows.</summary>
        Public Property PlayoutRemotePro As Boolean
        Public Property AnywherePro As Boolean
        Public Property AnywherePlus As Boolean
        Public Property Ocp As Boolean
        ''' <summary>The code's end, if it has one; past it the code allows nothing.</summary>
        Public Property ExpiryDateUtc As Date?

        Public ReadOnly Property HasExpired As Boolean
            Get
                Return ExpiryDateUtc.HasValue AndAlso ExpiryDateUtc.Value < Date.UtcNow
            End Get
        End Property
        ''' <summary>Whether the station's split player may play split breaks, and split groups.</summary>
        Public Property SplitBreaks As Boolean
        Public Property SplitGroups As Boolean
    End Class
End Namespace
