Imports Telerik.Windows.Controls

Namespace GaldeLio.Common6.UI
    ''' <summary>A view with ribbons of its own: the program unloads each when the view is torn down.</summary>
    Public Interface IViewRibbon
        ReadOnly Property HasRibbon As Boolean
        Property IsRibbonMinimised As Boolean
        Function GetAllRibbonViews() As List(Of RadRibbonView)
    End Interface
End Namespace
