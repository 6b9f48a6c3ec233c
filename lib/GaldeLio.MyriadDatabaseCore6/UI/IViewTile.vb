Imports System.Xml.Linq

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A view placed in a layout tile: the layout manager creates it from the tile's type, hands it
    ''' the settings and user, keeps its settings in the layout file (SetXml/GetXml) and starts and
    ''' stops it.
    ''' </summary>
    Public Interface IViewTile
        Inherits IMyriadViewTile

        Property CurrentUser As MyriadUser
        Property SharedSettings As SharedSettings
        ReadOnly Property HasRibbon As Boolean
        Property IsRibbonMinimised As Boolean

        Sub ProcessUserLoggingOut()
        Sub StartTile()
        Sub RestartTile()
        Sub StopTile(unloading As Boolean)

        ''' <summary>Reads the tile's settings element; layoutBasePath is the folder relative paths start from.</summary>
        Function SetXml(x As XElement, layoutBasePath As String) As Boolean
        Function GetXml() As XElement
    End Interface
End Namespace
