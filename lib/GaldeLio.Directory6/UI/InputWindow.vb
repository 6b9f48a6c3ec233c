Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Directory6.UI
    ''' <summary>A small dialog of labelled text and password boxes with OK and Cancel, for the directory's prompts.</summary>
    Friend Class InputWindow
        Inherits Window

        Private ReadOnly _Boxes As New List(Of Control)

        ''' <summary>Fields are (label, initial text, is password); a label alone is shown as a message.</summary>
        Public Sub New(owner As FrameworkElement, title As String, fields As IEnumerable(Of Tuple(Of String, String, Boolean)))
            Me.Title = title
            Me.Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))
            SizeToContent = SizeToContent.WidthAndHeight
            WindowStartupLocation = If(Me.Owner Is Nothing, WindowStartupLocation.CenterScreen, WindowStartupLocation.CenterOwner)
            Dim panel As New StackPanel With {.Margin = New Thickness(12), .MinWidth = 300}
            For Each field In fields
                panel.Children.Add(New TextBlock With {.Text = field.Item1, .Margin = New Thickness(0, 4, 0, 2), .TextWrapping = TextWrapping.Wrap})
                If field.Item2 Is Nothing Then Continue For
                Dim box As Control = If(field.Item3, New PasswordBox With {.Password = field.Item2}, CType(New TextBox With {.Text = field.Item2}, Control))
                _Boxes.Add(box)
                panel.Children.Add(box)
            Next
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 0, 8, 0)}
            AddHandler ok.Click, Sub() DialogResult = True
            buttons.Children.Add(ok)
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75})
            panel.Children.Add(buttons)
            Content = panel
        End Sub

        ''' <summary>Shows the dialog; the boxes' texts in order, or Nothing when cancelled.</summary>
        Public Function Ask() As List(Of String)
            If ShowDialog() <> True Then Return Nothing
            Return _Boxes.Select(Function(b) If(TypeOf b Is PasswordBox, DirectCast(b, PasswordBox).Password, DirectCast(b, TextBox).Text)).ToList
        End Function
    End Class
End Namespace
