' Stand-in for Telerik UI for WPF (not served): a WPF combo box that also keeps the items chosen when several may be.
Imports System.Collections.ObjectModel

Namespace Telerik.Windows.Controls
    Public Class RadComboBox
        Inherits ComboBox

        Public Property SelectionMode As SelectionMode = SelectionMode.Single

        Public ReadOnly Property SelectedItems As New ObservableCollection(Of Object)
    End Class
End Namespace
