Imports System.IO
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports Newtonsoft.Json

''' <summary>The directory's users and what the users of each security group may do in the program.</summary>
Public Class UserManagement
    ''' <summary>Lists the users who can log in, to change them; the changed rows are written back.</summary>
    Public Shared Async Function OpenUserManagementAsync(owner As FrameworkElement) As Task
        ' The directory database is held by the application, and while none is open the method
        ' returns before reading or showing anything.
        Dim database = My.Application.DirectoryDatabase
        If database Is Nothing Then Return
        ' A Nothing result from the read becomes an empty list, so the grid still opens and the
        ' write loop below has nothing to do.
        Dim contacts = If(Await database.ReadContactsWithLoginNameAsync(False), New List(Of Contact))
        ' A set, so a contact whose row is edited several times is written back only once.
        Dim changed As New HashSet(Of Contact)
        ' The grid edits the Contact objects in the list in place, and with adding and deleting
        ' rows switched off the list keeps the same items for the write-back.
        Dim grid As New DataGrid With {.ItemsSource = contacts, .CanUserAddRows = False, .CanUserDeleteRows = False}
        ' Each row whose edit ends puts its contact in the set, and only those contacts are
        ' written after the window closes.
        AddHandler grid.RowEditEnding, Sub(s, e) changed.Add(DirectCast(e.Row.Item, Contact))
        Dim window As New Window With {.Title = "Users", .Width = 800, .Height = 500, .Content = grid, .Owner = Window.GetWindow(owner)}
        ' ShowDialog blocks until the window closes; there is no OK or Cancel, so however it is
        ' closed the recorded rows are written.
        window.ShowDialog()
        For Each contact In changed
            ' Writes are awaited one at a time, in the set's order.
            Await database.WriteContactAsync(contact, False)
        Next
    End Function

    ''' <summary>Edits the program's permissions of a security group, kept as SecurityGroup{n}.json beside the users' preferences.</summary>
    Public Shared Function EditSecurityGroupPermissionsAsync(owner As FrameworkElement, group As SecurityGroup) As Task(Of Boolean)
        ' The group's Reference picks the file inside the folder of the current user's preferences
        ' base directory, with "" used when there is no current user or no preferences.
        Dim filename = MyriadUser.GetSecurityGroupPermissionsFilename(Path.GetDirectoryName(If(My.Application.CurrentUser?.Preferences?.BaseDirectory, "")), group.Reference)
        ' A saved file wins; without one, the administrator group starts from
        ' GetAdministratorPermissions and any other group from a new MyriadPermissions.
        Dim permissions = If(File.Exists(filename), JsonConvert.DeserializeObject(Of MyriadPermissions)(File.ReadAllText(filename)),
                             If(group.Reference = MyriadUser.ADMINISTRATOR_SECURITY_GROUP, MyriadPermissions.GetAdministratorPermissions, New MyriadPermissions))
        Dim panel As New StackPanel With {.Margin = New Thickness(12)}
        ' CObj makes an Object array so the three differently typed parts fit together; every
        ' Boolean property of each part becomes a check box named after the property, and its Tag
        ' keeps the part and property for writing back.
        Dim boxes = {CObj(permissions.General), permissions.Log, permissions.StationConnections}.SelectMany(
            Function(part) part.GetType.GetProperties.Where(Function(p) p.PropertyType Is GetType(Boolean)).
                Select(Function(p) New CheckBox With {.Content = p.Name, .Tag = Tuple.Create(part, p), .IsChecked = CBool(p.GetValue(part)), .Margin = New Thickness(0, 4, 0, 0)})).ToList
        boxes.ForEach(Sub(b) panel.Children.Add(b))
        Dim ok As New Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(0, 12, 0, 0)}
        panel.Children.Add(ok)
        Dim window As New Window With {.Title = $"{group.Name} permissions", .SizeToContent = SizeToContent.WidthAndHeight, .Content = panel, .Owner = Window.GetWindow(owner)}
        ' Setting DialogResult closes the window; any other way of closing makes ShowDialog return
        ' something other than True.
        AddHandler ok.Click, Sub() window.DialogResult = True
        ' Without OK, the loaded permissions are discarded and the file is left as it was.
        If window.ShowDialog() <> True Then Return Task.FromResult(False)
        For Each box In boxes
            Dim target = DirectCast(box.Tag, Tuple(Of Object, Reflection.PropertyInfo))
            ' IsChecked = True turns an unset (Nothing) box into False.
            target.Item2.SetValue(target.Item1, box.IsChecked = True)
        Next
        ' Creates the folder first, so saving works when it does not yet exist.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(filename)))
        ' The whole object is saved, so any non-Boolean properties keep the values that were
        ' loaded.
        File.WriteAllText(filename, JsonConvert.SerializeObject(permissions, Formatting.Indented))
        ' The work is synchronous, so the result is wrapped in a completed task.
        Return Task.FromResult(True)
    End Function
End Class
