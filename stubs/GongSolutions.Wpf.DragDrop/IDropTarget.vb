' Stand-in for gong-wpf-dragdrop's drop target: told while something is dragged over it and when it is dropped.
Namespace GongSolutions.Wpf.DragDrop
    Public Interface IDropTarget
        Sub DragOver(dropInfo As IDropInfo)
        Sub Drop(dropInfo As IDropInfo)
    End Interface
End Namespace
