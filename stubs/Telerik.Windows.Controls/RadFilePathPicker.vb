' Stand-in for Telerik's RadFilePathPicker: a plain WPF TextBox holding the path the user types.
Namespace Telerik.Windows.Controls
    Public Class RadFilePathPicker
        Inherits TextBox

        Public Shared ReadOnly FilePathProperty As DependencyProperty = DependencyProperty.Register("FilePath", GetType(String), GetType(RadFilePathPicker),
            New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) CType(d, RadFilePathPicker).Text = CStr(e.NewValue)))

        ''' <summary>
        ''' Each keystroke sets FilePath at once; there is no browse button or file dialog, unlike
        ''' Telerik's picker.
        ''' </summary>
        Public Sub New()
            AddHandler TextChanged, Sub() FilePath = Text
        End Sub

        Public Property FilePath As String
            Get
                Return CStr(GetValue(FilePathProperty))
            End Get
            Set(value As String)
                SetValue(FilePathProperty, value)
            End Set
        End Property
    End Class
End Namespace
