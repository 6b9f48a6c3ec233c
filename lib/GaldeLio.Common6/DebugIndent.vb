Namespace GaldeLio.Common6
    ''' <summary>
    ''' How a debug line changes the indent of the lines after it.
    ''' </summary>
    Public Enum DebugIndent
        None
        Indented
    End Enum
End Namespace
