Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.Common6.UI
    ''' <summary>Asks for one item of a list, shown by its key (or by its value when DisplayKey is off).</summary>
    Public Class SelectItemWindow
        Inherits Window

        ''' <summary>
        ''' The same instance is held by the window and the caller, so the chosen value lands in the
        ''' caller's object.
        ''' </summary>
        Public Class SelectItemParams
            Public Property DialogTitle As String
            Public Property DisplayKey As Boolean = True
            ''' <summary>The chosen item's value, once chosen.</summary>
            Public Property SelectedItem As Object
        End Class

        ''' <summary>
        ''' Kept so each Parameters assignment can rebind the list to a fresh snapshot of its
        ''' entries.
        ''' </summary>
        Private ReadOnly _Items As Dictionary(Of String, Object)
        Private ReadOnly _List As New ListBox With {.Height = 200}
        ''' <summary>
        ''' Starts with defaults so the constructor can apply a title and fill the list before Show
        ''' supplies the real params.
        ''' </summary>
        Private _Parameters As New SelectItemParams

        Public Sub New(items As Dictionary(Of String, Object))
            _Items = items
            Width = 320
            SizeToContent = SizeToContent.Height
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            AddHandler _List.MouseDoubleClick, Sub() Choose()
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 0, 6, 0)}
            AddHandler ok.Click, Sub() Choose()
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 8, 0, 0)}
            buttons.Children.Add(ok)
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75})
            Dim panel As New StackPanel With {.Margin = New Thickness(10)}
            panel.Children.Add(_List)
            panel.Children.Add(buttons)
            Content = panel
            ' Applies the defaults: title "Select", with entries shown by key.
            Parameters = _Parameters
        End Sub

        Public Property Parameters As SelectItemParams
            Get
                Return _Parameters
            End Get
            Set(value As SelectItemParams)
                _Parameters = value
                Title = If(value.DialogTitle, "Select")
                ' ToList takes a copy, so entries added to the dictionary later appear only after
                ' the next assignment; each row is a KeyValuePair.
                _List.ItemsSource = _Items.ToList()
                ' With DisplayKey off, the value is shown instead of the key.
                _List.DisplayMemberPath = If(value.DisplayKey, "Key", "Value")
            End Set
        End Property

        ''' <summary>
        ''' Shared by OK and double-click; with nothing selected it returns and the window stays
        ''' open.
        ''' </summary>
        Private Sub Choose()
            If _List.SelectedItem Is Nothing Then Return
            ' Stores the entry's value, not its key.
            _Parameters.SelectedItem = CType(_List.SelectedItem, KeyValuePair(Of String, Object)).Value
            DialogResult = True
        End Sub

        ''' <summary>The chosen item's value (also put in params), or Nothing when cancelled.</summary>
        Public Overloads Shared Function Show(owner As Window, items As Dictionary(Of String, Object), params As SelectItemParams) As Object
            ' The initializer runs after the constructor, so the setter fills the list a second
            ' time with the caller's params; Nothing is replaced by fresh defaults.
            Dim window As New SelectItemWindow(items) With {.Parameters = If(params, New SelectItemParams)}
            If owner IsNot Nothing AndAlso owner.IsVisible Then window.Owner = owner
            ' Nothing means cancelled, but a dictionary value that is itself Nothing also returns
            ' Nothing when chosen.
            Return If(window.ShowDialog() = True, window.Parameters.SelectedItem, Nothing)
        End Function
    End Class
End Namespace
