Imports System.IO
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>The user logged in to a Myriad program (a directory contact); the tiles and windows are handed the current one.</summary>
    Public Class MyriadUser
        Inherits Directory6.Contact

        ''' <summary>The security group of the directory's administrators.</summary>
        Public Const ADMINISTRATOR_SECURITY_GROUP As Integer = 2

        Public Property Preferences As Preferences
        Public Property MyriadPermissions As New MyriadPermissions
        ''' <summary>The user's directory identity.</summary>
        Public Property GUID As Guid

        ''' <summary>Raised when the user has changed the preferences, so that open views apply them.</summary>
        Public Event PreferencesCustomised As EventHandler

        Public Sub TriggerPreferencesCustomised(e As EventArgs)
            RaiseEvent PreferencesCustomised(Me, e)
        End Sub

        ''' <summary>
        ''' The permissions of the user's security group, from SecurityGroup{n}.json beside the users'
        ''' folders; a group without one gets every right if it is the administrators', else the defaults.
        ''' </summary>
        Public Sub FillMyriadPermissions()
            Dim filename = GetSecurityGroupPermissionsFilename(Path.GetDirectoryName(If(Preferences?.BaseDirectory, "")), SecurityGroup)
            If File.Exists(filename) Then
                MyriadPermissions = JsonConvert.DeserializeObject(Of MyriadPermissions)(File.ReadAllText(filename))
            Else
                MyriadPermissions = If(SecurityGroup = ADMINISTRATOR_SECURITY_GROUP, MyriadPermissions.GetAdministratorPermissions, New MyriadPermissions)
            End If
        End Sub

        Public Shared Function GetSecurityGroupPermissionsFilename(usersDirectory As String, securityGroup As Integer) As String
            Return Path.Combine(If(usersDirectory, ""), $"SecurityGroup{securityGroup}.json")
        End Function
    End Class
End Namespace
