Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public NotInheritable Class DbCoreShared
        ''' <summary>
        ''' The mode of a station's audio engine (QAE): not running (Na, also called Main), not
        ''' connected, stopped, standing by, frozen, playing the log automatically, or manual (Event,
        ''' Until).
        ''' </summary>
        Public Enum QaeModeEnum
            Na
            Main = Na
            Disconnected
            [Stop]
            Standby
            Frozen
            Auto
            [Event]
            Until
        End Enum
    End Class
End Namespace
