Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A user's choices for the media editor.</summary>
    Public Class SmoothEditPreferences
        Public Property OpenFullEditOnLoad As Boolean
        Public Property SetFocusToMediaContentOnLoad As Boolean
    End Class
End Namespace
