Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A user's choices for the recorders: start on a level, and what they show.</summary>
    Public Class RecorderPreferences
        Public Property UseLevelTrigger As Boolean
        Public Property LevelTriggerPercent As Integer
        Public Property ShowVuBars As Boolean = True
        Public Property DetailedView As Boolean
        Public Property ShowWaveForm As Boolean = True
    End Class
End Namespace
