' Stand-in for Telerik UI for WPF (not served): the property grid, a plain WPF control holding the item it shows, with the events its users handle.
Namespace Telerik.Windows.Controls
    Public Class RadPropertyGrid
        Inherits Control

        Public Shared ReadOnly ItemProperty As DependencyProperty =
            DependencyProperty.Register("Item", GetType(Object), GetType(RadPropertyGrid))

        Public Property Item As Object
            Get
                Return GetValue(ItemProperty)
            End Get
            Set(value As Object)
                SetValue(ItemProperty, value)
            End Set
        End Property

        Public Property NestedPropertiesVisibility As Visibility
        Public Property AutoGeneratePropertyDefinitions As Boolean

        Public Event AutoGeneratingPropertyDefinition As EventHandler(Of Data.PropertyGrid.AutoGeneratingPropertyDefinitionEventArgs)
        Public Event SelectionChanged As EventHandler(Of SelectionChangeEventArgs)
        Public Event EditEnded As EventHandler(Of Data.PropertyGrid.PropertyGridEditEndedEventArgs)
    End Class
End Namespace
