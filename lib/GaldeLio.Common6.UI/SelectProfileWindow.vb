Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Common6.UI
    ''' <summary>Asks for one of this computer's profiles (the folders beside Profile1's).</summary>
    Public Class SelectProfileWindow
        Inherits Window

        Private ReadOnly _List As New ListBox With {.Height = 200}

        ''' <summary>
        ''' A Nothing title falls back to "Select Profile".
        ''' </summary>
        Private Sub New(title As String, profiles As List(Of String), selected As String)
            Me.Title = If(title, "Select Profile")
            Width = 320
            SizeToContent = SizeToContent.Height
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            _List.ItemsSource = profiles
            ' Preselects the given name ignoring case; with no match or no name, nothing is
            ' selected.
            _List.SelectedItem = profiles.FirstOrDefault(Function(p) String.Equals(p, selected, StringComparison.OrdinalIgnoreCase))
            AddHandler _List.MouseDoubleClick, Sub() If _List.SelectedItem IsNot Nothing Then DialogResult = True
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 0, 6, 0)}
            ' Unlike a bare confirm, OK needs a selection, so a confirmed window always has a
            ' profile chosen.
            AddHandler ok.Click, Sub() If _List.SelectedItem IsNot Nothing Then DialogResult = True
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
            buttons.Children.Add(ok)
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75})
            Dim panel As New StackPanel With {.Margin = New Thickness(10)}
            panel.Children.Add(_List)
            panel.Children.Add(buttons)
            Content = panel
        End Sub

        ''' <summary>The chosen profile's name (also put in params), or "" when cancelled.</summary>
        Public Overloads Shared Function Show(owner As Window, locationTypes As ProfileDescription.LocationTypeFlags, title As String, params As SelectProfileParams) As String
            ' The profiles are the sibling folders of Profile1's local profile folder, so this
            ' takes that folder's parent.
            Dim root = Path.GetDirectoryName(Profiles.GetLocalProfileDirectory("Profile1", ""))
            ' Each subfolder's name is a profile, sorted by name; a missing root gives an empty
            ' list.
            Dim names = If(Directory.Exists(root), Directory.GetDirectories(root).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(n) n).ToList, New List(Of String))
            ' When no folders exist, Profile1 is still offered so there is always something to
            ' pick.
            If names.Count = 0 Then names.Add("Profile1")
            Dim window As New SelectProfileWindow(title, names, params?.SelectedProfileName)
            If owner IsNot Nothing AndAlso owner.IsVisible Then window.Owner = owner
            If window.ShowDialog() <> True Then Return ""
            ' Confirmation required a selection, so this is one of the listed names.
            Dim name = CStr(window._List.SelectedItem)
            ' Written back so the next call preselects it.
            If params IsNot Nothing Then params.SelectedProfileName = name
            Return name
        End Function
    End Class
End Namespace
