Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>The state of a stored item.</summary>
    <Flags>
    Public Enum ItemStatusFlags
        None = 0
        Deleted = 1
    End Enum
End Namespace
