Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutSettingsCore
        ''' <summary>Which keys of a control surface need a held press (LEDOnly) or only show (DisplayOnly).</summary>
        Public Enum ButtonsSafetyModeEnum
            None
            LEDOnly
            DisplayOnly
        End Enum

        Public ReadOnly Property Connections As New ConnectionSettings

        ''' <summary>The program's connections to other devices and programs.</summary>
        Partial Public Class ConnectionSettings
            ''' <summary>The MIDI controllers the program knows.</summary>
            Public Enum MidiControllerDeviceTypeEnum
                None
                KorgNanoKontrol2
                XTouch
                FaderFox_EC4
                Novation_Headphone
            End Enum
        End Class
    End Class
End Namespace
