' Stand-in for Telerik's routed event arguments: those of a plain WPF routed event.
Namespace Telerik.Windows
    Public Class RadRoutedEventArgs
        Inherits System.Windows.RoutedEventArgs

        Public Sub New(routedEvent As System.Windows.RoutedEvent, source As Object)
            MyBase.New(routedEvent, source)
        End Sub
    End Class
End Namespace
