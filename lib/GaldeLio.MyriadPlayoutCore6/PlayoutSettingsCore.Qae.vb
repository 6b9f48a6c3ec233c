Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        Public ReadOnly Property Qae As New QaeSettings

        ''' <summary>The profile's settings for its stations' audio engines.</summary>
        Public Class QaeSettings
            Public Property ForceQaeMode As Boolean
        End Class
    End Class
End Namespace
