' Stand-in for Telerik UI for WPF (not served): a ribbon button, a plain WPF button showing its text.
Imports System.Windows.Media

Namespace Telerik.Windows.Controls
    Public Class RadRibbonButton
        Inherits Button

        Public Shared ReadOnly LargeImageProperty As DependencyProperty =
            DependencyProperty.Register("LargeImage", GetType(ImageSource), GetType(RadRibbonButton))

        Public Property LargeImage As ImageSource
            Get
                Return CType(GetValue(LargeImageProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(LargeImageProperty, value)
            End Set
        End Property

        Public Shared ReadOnly SmallImageProperty As DependencyProperty =
            DependencyProperty.Register("SmallImage", GetType(ImageSource), GetType(RadRibbonButton))

        Public Property SmallImage As ImageSource
            Get
                Return CType(GetValue(SmallImageProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(SmallImageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Size is only kept here and changes nothing on screen; in Telerik it picks the button's
        ''' large or small layout.
        ''' </summary>
        Public Property Size As RibbonView.ButtonSize

        Public Property Text As String
            Get
                Return TryCast(Content, String)
            End Get
            Set(value As String)
                Content = value
            End Set
        End Property
    End Class
End Namespace
