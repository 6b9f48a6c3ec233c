' Stand-in for Telerik's RadDropDownButton: a toggle button whose drop-down content opens below it (DropDownOpening first).
Imports System.Windows.Controls.Primitives

Namespace Telerik.Windows.Controls
    <System.Windows.Markup.ContentProperty("DropDownContent")>
    Public Class RadDropDownButton
        Inherits ToggleButton

        Private ReadOnly _Popup As New Popup With {.StaysOpen = False, .Placement = PlacementMode.Bottom}

        Public Sub New()
            _Popup.PlacementTarget = Me
            AddHandler _Popup.Closed, Sub() IsChecked = False
        End Sub

        Public Property DropDownContent As Object
            Get
                Return _Popup.Child
            End Get
            Set(value As Object)
                _Popup.Child = TryCast(value, UIElement)
            End Set
        End Property

        ''' <summary>
        ''' This is a plain CLR property, so it can't be a binding target, whereas Telerik's IsOpen
        ''' is a dependency property.
        ''' </summary>
        Public Property IsOpen As Boolean
            Get
                Return _Popup.IsOpen
            End Get
            Set(value As Boolean)
                _Popup.IsOpen = value
                IsChecked = value
            End Set
        End Property

        Public Event DropDownOpening As RoutedEventHandler

        Protected Overrides Sub OnChecked(e As RoutedEventArgs)
            MyBase.OnChecked(e)
            RaiseEvent DropDownOpening(Me, New RoutedEventArgs())
            _Popup.IsOpen = True
        End Sub
    End Class
End Namespace
