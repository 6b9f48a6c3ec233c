Namespace My
    ''' <summary>My.Settings: the program's user settings (MySettings).</summary>
    <HideModuleName>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                ' Every My.Settings use reads and writes this same MySettings.Default instance.
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
