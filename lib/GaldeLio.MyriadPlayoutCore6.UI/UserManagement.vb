Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The directory's users and the Myriad permissions of their security groups.</summary>
    Public NotInheritable Class UserManagement
        Private Sub New()
        End Sub

        ''' <summary>Shows the directory's contacts to change their security groups, and writes those changed.</summary>
        Public Shared Async Function OpenUserManagementAsync(owner As FrameworkElement) As Task(Of Boolean)
            Dim directory = DbCoreUIShared.SharedPrimaryMyriadDatabase?.DirectoryDatabase
            If directory Is Nothing Then Return False
            Dim contacts = Await directory.ReadContactsWithLoginNameAsync(False)
            If contacts Is Nothing Then Return False
            Dim groups = contacts.ToDictionary(Function(c) c.Reference, Function(c) c.SecurityGroup)
            Dim grid As New DataGrid With {.ItemsSource = contacts, .CanUserAddRows = False, .CanUserDeleteRows = False}
            Dim window As New Window With {.Title = "Users", .Width = 700, .Height = 500, .Content = grid, .Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))}
            window.ShowDialog()
            Dim result = True
            For Each contact In contacts.Where(Function(c) c.SecurityGroup <> groups(c.Reference))
                result = result And Await directory.WriteContactAsync(contact, False)
            Next
            Return result
        End Function

        ''' <summary>Edits the Myriad permissions of the security group (SecurityGroup{n}.json beside the users' folders); True when they were written.</summary>
        Public Shared Function EditSecurityGroupPermissionsAsync(owner As FrameworkElement, group As SecurityGroup) As Task(Of Boolean)
            Dim database = DbCoreUIShared.SharedPrimaryMyriadDatabase
            If database Is Nothing OrElse group Is Nothing Then Return Task.FromResult(False)
            Dim filename = MyriadUser.GetSecurityGroupPermissionsFilename(database.FileLocations.Users, group.Reference)
            Dim permissions = If(File.Exists(filename), JsonConvert.DeserializeObject(Of MyriadPermissions)(File.ReadAllText(filename)),
                                 If(group.Reference = MyriadUser.ADMINISTRATOR_SECURITY_GROUP, MyriadPermissions.GetAdministratorPermissions, New MyriadPermissions))
            Dim editor As New SettingsEditorWindow(owner, $"{group.Name} permissions", {New KeyValuePair(Of String, Object)("General", permissions.General), New KeyValuePair(Of String, Object)("Log", permissions.Log),
                                                   New KeyValuePair(Of String, Object)("Station connections", permissions.StationConnections), New KeyValuePair(Of String, Object)("Media items", permissions.MediaItems)})
            If editor.ShowDialog() <> True Then Return Task.FromResult(False)
            Directory.CreateDirectory(Path.GetDirectoryName(filename))
            File.WriteAllText(filename, JsonConvert.SerializeObject(permissions, Formatting.Indented))
            Return Task.FromResult(True)
        End Function
    End Class
End Namespace
