Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>The user logged in to a Myriad program; the tiles and windows are handed the current one.</summary>
    Public Class MyriadUser
        Inherits Directory6.Contact

        Public Property Preferences As Preferences
        Public Property MyriadPermissions As New MyriadPermissions
        ''' <summary>The user's directory identity.</summary>
        Public Property GUID As Guid

        ''' <summary>Raised when the user has changed the preferences, so that open views apply them.</summary>
        Public Event PreferencesCustomised As EventHandler

        Public Sub TriggerPreferencesCustomised(e As EventArgs)
            RaiseEvent PreferencesCustomised(Me, e)
        End Sub
    End Class
End Namespace
