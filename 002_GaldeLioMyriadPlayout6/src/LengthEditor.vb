''' <summary>
''' A length shown (and edited while enabled) as text, with its label on the left when ShowLabel
''' is set and a border when HasBorder is set. Of the editor's other parts, the start editor, the
''' clear button and the range, none is shown in this plain form.
''' </summary>
Public Class LengthEditor
    Inherits UserControl

    Public Shared ReadOnly DisplayStringProperty As DependencyProperty =
        DependencyProperty.Register("DisplayString", GetType(String), GetType(LengthEditor), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Private ReadOnly _Label As New Label With {.Padding = New Thickness(2, 0, 4, 0), .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly _Text As New TextBox With {.VerticalContentAlignment = VerticalAlignment.Center}

    Public Sub New()
        Dim panel As New DockPanel
        DockPanel.SetDock(_Label, Dock.Left)
        panel.Children.Add(_Label)
        panel.Children.Add(_Text)
        _Text.SetBinding(TextBox.TextProperty, New Binding("DisplayString") With {.Source = Me})
        Content = panel
        ShowLabel = False
    End Sub

    Public Property DisplayString As String
        Get
            Return CStr(GetValue(DisplayStringProperty))
        End Get
        Set(value As String)
            SetValue(DisplayStringProperty, value)
        End Set
    End Property

    Public Property TimeLabelText As String
        Get
            Return CStr(_Label.Content)
        End Get
        Set(value As String)
            _Label.Content = value
        End Set
    End Property

    Public Property ShowLabel As Boolean
        Get
            Return _Label.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            _Label.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property

    Public Property HasBorder As Boolean
        Get
            Return BorderThickness.Left > 0
        End Get
        Set(value As Boolean)
            BorderThickness = New Thickness(If(value, 1, 0))
        End Set
    End Property

    Public Property EditStartVisible As Boolean
    Public Property ClearTimeVisible As Boolean
    Public Property ShowRange As Boolean
    Public Property FormatLeftText As String
    Public Property TextAlwaysFitsAvailableSpace As Boolean
End Class
