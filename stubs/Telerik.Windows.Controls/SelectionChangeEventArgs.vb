' Stand-in for Telerik's SelectionChangeEventArgs: the items added to and removed from a selection.
Namespace Telerik.Windows.Controls
    Public Class SelectionChangeEventArgs
        Inherits EventArgs

        Public ReadOnly Property AddedItems As IList(Of Object)
        Public ReadOnly Property RemovedItems As IList(Of Object)

        Public Sub New(addedItems As IList, removedItems As IList)
            Me.AddedItems = addedItems.Cast(Of Object).ToList()
            Me.RemovedItems = removedItems.Cast(Of Object).ToList()
        End Sub
    End Class
End Namespace
