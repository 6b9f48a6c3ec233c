Imports System.Windows.Controls
Imports System.Windows.Input

Namespace GaldeLio.Common6.UI
    ''' <summary>A toolbar button for a command; a routed UI command's text is its caption.</summary>
    Public Class CommandExplorerButton
        Inherits Button

        Protected Overrides Sub OnPropertyChanged(e As System.Windows.DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is CommandProperty AndAlso Content Is Nothing Then Content = TryCast(Command, RoutedUICommand)?.Text
        End Sub
    End Class
End Namespace
