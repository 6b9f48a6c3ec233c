Imports System.Xml.Linq
Imports GaldeLio.Common6.Metrics

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' What any Myriad view shows of itself (its title and its usage watcher), and how the program
    ''' runs it: it hands the view the settings, keeps its settings in the layout file (SetXml/GetXml),
    ''' and starts and stops it.
    ''' </summary>
    Public Interface IMyriadViewTile
        ReadOnly Property TileTitle As String
        ReadOnly Property MetricsWatcher As ViewWatcher
        Property SharedSettings As SharedSettings

        Sub ProcessUserLoggingOut()
        Sub StartTile()
        Sub RestartTile()
        Sub StopTile(unloading As Boolean)

        ''' <summary>Reads the tile's settings element; layoutBasePath is the folder relative paths start from.</summary>
        Function SetXml(x As XElement, layoutBasePath As String) As Boolean
        Function GetXml() As XElement
    End Interface
End Namespace
