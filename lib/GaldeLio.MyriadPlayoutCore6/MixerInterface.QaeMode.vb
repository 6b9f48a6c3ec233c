Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public MustInherit Class MixerInterface
        ''' <summary>The mode of the station's audio engine, as last told by the station.</summary>
        Public Property CurrentQaeMode As DbCoreShared.QaeModeEnum
    End Class
End Namespace
