Imports System.Xml.Linq
Imports GaldeLio.Common6.Metrics

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The window where the database's media information (its custom media fields) is managed; the program runs it as a tile.</summary>
    Public Class ManageMediaInfoWindow
        Inherits Window
        Implements IViewTileDatabase

        ''' <summary>
        ''' Both the window's content and the list the custom field types are loaded into.
        ''' </summary>
        Private ReadOnly _Fields As New ListBox

        Sub New()
            Content = _Fields
        End Sub

        ''' <summary>
        ''' Fixed title; it never changes.
        ''' </summary>
        Public ReadOnly Property TileTitle As String = "Manage Media Info" Implements IMyriadViewTile.TileTitle
        ''' <summary>
        ''' Created with the window itself, so metrics follow this window.
        ''' </summary>
        Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IMyriadViewTile.MetricsWatcher
        Public Property SharedSettings As SharedSettings Implements IMyriadViewTile.SharedSettings
        Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        ''' <summary>
        ''' Never set, so it is always False.
        ''' </summary>
        Public ReadOnly Property HasRibbon As Boolean Implements IViewTile.HasRibbon
        Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback

        ''' <summary>Reads the database's custom media fields into the window; False without a database.</summary>
        Public Async Function LoadInformationAsync() As Task(Of Boolean)
            If MyriadDatabase Is Nothing Then Return False
            ' The field types become the list's items directly; each call replaces the previous
            ' list.
            _Fields.ItemsSource = Await MyriadDatabase.ReadMediaCustomFieldTypesAsync()
            Return True
        End Function

        Public Sub ProcessUserLoggingOut() Implements IMyriadViewTile.ProcessUserLoggingOut
            ' Logging out closes the window instead of leaving it open for the next user.
            Close()
        End Sub

        ''' <summary>
        ''' Does nothing; the fields are read only by RestartTile or a direct call to
        ''' LoadInformationAsync.
        ''' </summary>
        Public Sub StartTile() Implements IMyriadViewTile.StartTile
        End Sub

        Public Sub RestartTile() Implements IMyriadViewTile.RestartTile
            ' Started without awaiting, so its True or False result is dropped.
            LoadInformationAsync()
        End Sub

        Public Sub StopTile(unloading As Boolean) Implements IMyriadViewTile.StopTile
        End Sub

        Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IMyriadViewTile.SetXml
            ' Any element is accepted and nothing is read from it; only Nothing is rejected.
            Return x IsNot Nothing
        End Function

        Public Function GetXml() As XElement Implements IMyriadViewTile.GetXml
            ' An empty element named manageMediaInfoSettings, since the window stores no settings.
            Return New XElement("manageMediaInfoSettings")
        End Function
    End Class
End Namespace
