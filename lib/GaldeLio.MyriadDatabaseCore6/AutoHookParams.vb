Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>How automatic hooks (short previews of coming items) are built.</summary>
    Public Class AutoHookParams
        ''' <summary>
        ''' SelectionMode is never initialised, so a new instance starts at Random, the value 0.
        ''' </summary>
        Public Enum SelectionModeEnum
            Random = 0
            Sequential = 1
        End Enum

        Public Property StartMediaId As Integer
        Public Property SeparatorMediaId As Integer
        Public Property EndMediaId As Integer
        Public Property AlternateMediaId As Integer
        ''' <summary>
        ''' A new instance starts with NumberItems at 3, NumberHours at 1 and StopAtNextHook True;
        ''' the media ids start at 0.
        ''' </summary>
        Public Property NumberItems As Integer = 3
        Public Property NumberHours As Integer = 1
        Public Property SelectionMode As SelectionModeEnum
        Public Property StopAtNextHook As Boolean = True
    End Class
End Namespace
