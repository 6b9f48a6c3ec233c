Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        Public ReadOnly Property Qae As New QaeSettings

        ''' <summary>How the program's audio engines run.</summary>
        Public Class QaeSettings
            ''' <summary>The engines keep the mode they are given, whatever else would change it.</summary>
            Public Property ForceQaeMode As Boolean
        End Class
    End Class
End Namespace
