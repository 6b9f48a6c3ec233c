Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>Extra information read with media items.</summary>
    <Flags>
    Public Enum MediaItemExtraInfoEnum
        None = 0
    End Enum
End Namespace
