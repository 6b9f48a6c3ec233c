' Stand-in for gong-wpf-dragdrop's drop information: what is dragged, onto what, and the effect the target allows.
Namespace GongSolutions.Wpf.DragDrop
    Public Interface IDropInfo
        ReadOnly Property Data As Object
        ReadOnly Property TargetItem As Object
        ReadOnly Property VisualTarget As System.Windows.UIElement
        Property Effects As System.Windows.DragDropEffects
        Property NotHandled As Boolean
    End Interface
End Namespace
