Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Common6.UI
    ''' <summary>Which characters an input box accepts.</summary>
    Public Class GoodInputBoxParams
        ''' <summary>
        ''' Any keeps the text as typed, and Filename passes it through SanitiseFilename.
        ''' </summary>
        Public Enum ValidCharsEnum
            Any
            Filename
        End Enum

        Public Property ValidChars As ValidCharsEnum

        ''' <summary>
        ''' The only constructor, so the accepted characters are always given when the object is
        ''' made.
        ''' </summary>
        Public Sub New(validChars As ValidCharsEnum)
            Me.ValidChars = validChars
        End Sub
    End Class

    ''' <summary>Asks for a line of text; a file name loses the characters a file name can't hold.</summary>
    Public NotInheritable Class GoodInputbox
        Private Sub New()
        End Sub

        ''' <summary>True when the user confirmed; value then holds the text entered.</summary>
        Public Shared Function Show(owner As Window, prompt As String, ByRef value As String, defaultValue As String, title As String, params As GoodInputBoxParams) As Boolean
            ' The incoming value is preferred, and defaultValue is shown only when value is
            ' Nothing.
            Dim box As New TextBox With {.Text = If(value, defaultValue), .Margin = New Thickness(0, 6, 0, 0)}
            ' CenterOwner only centres the box when an owner is set below.
            Dim window As New Window With {.Title = title, .Width = 380, .SizeToContent = SizeToContent.Height, .WindowStartupLocation = WindowStartupLocation.CenterOwner, .ResizeMode = ResizeMode.NoResize}
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 0, 6, 0)}
            ' OK confirms; Cancel, through IsCancel, and closing the window both make ShowDialog
            ' return something other than True.
            AddHandler ok.Click, Sub() window.DialogResult = True
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
            buttons.Children.Add(ok)
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75})
            Dim panel As New StackPanel With {.Margin = New Thickness(10)}
            panel.Children.Add(New TextBlock With {.Text = prompt, .TextWrapping = TextWrapping.Wrap})
            panel.Children.Add(box)
            panel.Children.Add(buttons)
            window.Content = panel
            ' The owner is set only while it is visible, because WPF does not allow a window that
            ' has not been shown to be an owner.
            If owner IsNot Nothing AndAlso owner.IsVisible Then window.Owner = owner
            ' Focus is given once the box has loaded, so typing goes straight into it.
            AddHandler window.Loaded, Sub() box.Focus()
            ' On cancel, value keeps what the caller passed in.
            If window.ShowDialog() <> True Then Return False
            ' With params Nothing, the comparison gives Nothing, which If treats as False, so the
            ' text is returned as typed.
            value = If(params?.ValidChars = GoodInputBoxParams.ValidCharsEnum.Filename, SanitiseFilename(box.Text, ""), box.Text)
            Return True
        End Function

        ''' <summary>
        ''' The same box without an owner window.
        ''' </summary>
        Public Shared Function Show(prompt As String, ByRef value As String, defaultValue As String, title As String, params As GoodInputBoxParams) As Boolean
            Return Show(Nothing, prompt, value, defaultValue, title, params)
        End Function
    End Class
End Namespace
