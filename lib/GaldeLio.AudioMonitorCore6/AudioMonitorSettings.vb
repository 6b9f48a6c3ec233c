Namespace GaldeLio.AudioMonitorCore6
    ''' <summary>The settings of an audio monitor tile; the layout editor gives them an editor of their own.</summary>
    Public Class AudioMonitorSettings
    End Class
End Namespace
