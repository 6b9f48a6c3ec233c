Namespace GaldeLio.Common6
    ''' <summary>
    ''' How a debug line changes the indent of the lines after it.
    ''' </summary>
    Public Enum DebugIndent
        None
    End Enum
End Namespace
