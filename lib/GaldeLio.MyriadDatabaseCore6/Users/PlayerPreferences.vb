Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A user's choices for how the media players show and protect what they play.</summary>
    Public Class PlayerPreferences
        Public Property AutoStartPreviewedItems As Boolean
        Public Property AlwaysShowTransportControls As Boolean
        ''' <summary>
        ''' Defaults to True, so a new object, or a preferences file read by XmlSerializer without
        ''' this element, keeps running media protected.
        ''' </summary>
        Public Property PreventRunningMediaBeingClosed As Boolean = True
        Public Property PreventRunningMediaBeingReplaced As Boolean = True
        Public Property ShowCurrentVolume As Boolean
        Public Property ShowLargeCurrentVolume As Boolean
        Public Property ShowCurrentVolumeMiniPlayers As Boolean
        Public Property ShowLargeCurrentVolumeMiniPlayers As Boolean
        ''' <summary>
        ''' Defaults to True. The same holds for ShowVuBars and ShowWaveForm when a file lacks them.
        ''' </summary>
        Public Property ShowPictures As Boolean = True
        Public Property ShowVuBars As Boolean = True
        Public Property ShowWaveForm As Boolean = True
        Public Property ShowMediaId As Boolean
    End Class
End Namespace
