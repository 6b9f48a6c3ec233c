' Stand-in for Telerik's SelectionChangeEventArgs: the items added to and removed from a selection.
Namespace Telerik.Windows.Controls
    Public Class SelectionChangeEventArgs
        Inherits EventArgs

        Public ReadOnly Property AddedItems As IList
        Public ReadOnly Property RemovedItems As IList

        Public Sub New(addedItems As IList, removedItems As IList)
            Me.AddedItems = addedItems
            Me.RemovedItems = removedItems
        End Sub
    End Class
End Namespace
