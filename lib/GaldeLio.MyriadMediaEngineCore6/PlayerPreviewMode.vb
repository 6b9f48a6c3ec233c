Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>
    ''' A player's preview (pre-fade listen) mode as a command names it: off, asked for (on once the
    ''' player is empty) or on at once. The commands name each mode two ways; both names stand for it,
    ''' and the zero value means the text was not understood.
    ''' </summary>
    Public Enum PlayerPreviewMode
        Null = 0
        Unknown = Null
        Disabled = 1
        Clear = Disabled
        Requested = 2
        RequestToEnter = Requested
        Active = 3
        Force = Active
    End Enum
End Namespace
