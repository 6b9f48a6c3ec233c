Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    Partial Public NotInheritable Class PlayoutCoreUIShared
        ''' <summary>Asks which media item of the library to take (by its media id); Nothing when cancelled or not found.</summary>
        Public Shared Async Function BrowseForLibraryItemAsync(parentElement As FrameworkElement, database As MyriadDatabaseBase, currentUser As MyriadUser, mediaEngine As MediaEngine,
                                                               stationId As Object, appCallback As IAppCallback, selectedItem As Object, params As BrowseForLibraryItemParams) As Task(Of MediaItem)
            ' Only a MyriadDatabase has the Media reader used at the end. Any other database, or
            ' Nothing, returns Nothing at once, before any window is built.
            Dim myriadDatabase = TryCast(database, MyriadDatabase)
            If myriadDatabase Is Nothing Then Return Nothing
            Dim idBox As New TextBox With {.MinWidth = 200}
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(0, 8, 0, 0)}
            Dim panel As New StackPanel With {.Margin = New Thickness(12)}
            panel.Children.Add(New TextBlock With {.Text = "Media id"})
            panel.Children.Add(idBox)
            panel.Children.Add(ok)
            ' Owner is set only when a parent element is given, so the dialog belongs to that
            ' element's window. Window.GetWindow may itself give Nothing.
            Dim window As New Window With {.Title = "Media library", .SizeToContent = SizeToContent.WidthAndHeight, .Content = panel, .Owner = If(parentElement Is Nothing, Nothing, Window.GetWindow(parentElement))}
            ' Setting DialogResult closes the modal window and makes ShowDialog return True.
            ' Closing it any other way gives False.
            AddHandler ok.Click, Sub() window.DialogResult = True
            Dim mediaId As Integer
            ' Cancelling, or text that is not a whole number after trimming (for example "12a" or
            ' empty), returns Nothing without touching the database.
            If window.ShowDialog() <> True OrElse Not Integer.TryParse(idBox.Text.Trim, mediaId) Then Return Nothing
            ' The read runs on a thread-pool thread so the window's thread is not held. Whatever
            ' ReadItem gives for the id is the result.
            Return Await Task.Run(Function() myriadDatabase.Media.ReadItem(mediaId, False))
        End Function
    End Class
End Namespace
