Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>
    ''' Editor of one now-playing item: its data context holds LogItem (media id and title) and
    ''' Artist1Name to Artist3Name; the buttons run the commands of the view (a UserControl) that holds the editor,
    ''' with the item as their parameter.
    ''' </summary>
    Public Class NowPlayingItem
        Inherits UserControl

        Public Sub New()
            Dim panel As New StackPanel
            For Each field In {"Media Id|LogItem.MediaId", "Title|LogItem.ItemTitle", "Artist|Artist1Name", "Artist 2|Artist2Name", "Artist 3|Artist3Name"}
                Dim parts = field.Split("|"c)
                panel.Children.Add(New Label With {.Content = parts(0)})
                Dim box As New TextBox
                box.SetBinding(TextBox.TextProperty, New Binding(parts(1)) With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
                panel.Children.Add(box)
            Next
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal}
            For Each action In {"Browse|BrowseForMediaItemCommand", "Fill|FillWithMediaItemCommand", "Current|FillWithCurrentItemCommand", "Clear|ClearItemCommand"}
                Dim parts = action.Split("|"c)
                Dim button As New Button With {.Content = parts(0), .Margin = New Thickness(0, 5, 5, 0)}
                button.SetBinding(Button.CommandProperty, New Binding(parts(1)) With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(UserControl), 2)})
                button.SetBinding(Button.CommandParameterProperty, New Binding())
                buttons.Children.Add(button)
            Next
            panel.Children.Add(buttons)
            Content = panel
        End Sub
    End Class
End Namespace
