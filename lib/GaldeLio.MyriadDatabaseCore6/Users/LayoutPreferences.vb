Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A user's choices for the layout windows.</summary>
    Public Class LayoutPreferences
        Public Property SelectTabOnDragOver As Boolean = True
        Public Property ShowLargeFonts As Boolean
    End Class
End Namespace
