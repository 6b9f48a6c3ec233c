Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A view placed in a layout tile: the layout manager creates it from the tile's type, hands it
    ''' the user, and runs it as any Myriad view.
    ''' </summary>
    Public Interface IViewTile
        Inherits IMyriadViewTile

        Property CurrentUser As MyriadUser
        ReadOnly Property HasRibbon As Boolean
        Property IsRibbonMinimised As Boolean
    End Interface
End Namespace
