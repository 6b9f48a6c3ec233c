Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6.UI.Adverts
    ''' <summary>The station's coming adverts: the log items that play commercials, from this hour on.</summary>
    Public Class AdvertManagementWindow
        Inherits Window
        Implements IViewTileStation

        Private ReadOnly _Database As MyriadDatabase

        Public Property StationId As Integer Implements IViewTileStation.StationId
        Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId
        Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
        Public ReadOnly Property HasRibbon As Boolean = False Implements IViewTile.HasRibbon
        Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Public ReadOnly Property TileTitle As String = "Adverts" Implements IViewTile.TileTitle
        ''' <summary>
        ''' The auto-property initialiser runs before the constructor body, so the watcher is made
        ''' with this window before its size and title are set.
        ''' </summary>
        Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IViewTile.MetricsWatcher

        Public Sub New(database As MyriadDatabase, stationId As Integer)
            _Database = database
            Me.StationId = stationId
            Title = TileTitle
            Width = 800
            Height = 550
            ' WPF can raise Loaded more than once, for example when the window is loaded into the
            ' visual tree again, and each time the query runs again and replaces the grid.
            AddHandler Loaded, Sub() StartTile()
        End Sub

        ''' <summary>
        ''' Being Async Sub, this returns to its caller at the first Await, and Content is set only
        ''' when the query finishes; with no database the window keeps its empty content.
        ''' </summary>
        Public Async Sub StartTile() Implements IViewTile.StartTile
            If _Database Is Nothing Then Return
            ' The current UTC time is turned into a sequence base, so rows whose SequenceBase is
            ' lower, in earlier hours, are left out; the enum is cast to Integer to match the
            ' stored column, and deleted rows are skipped by IsDeleted = 0.
            Content = New Controls.DataGrid With {.IsReadOnly = True, .ItemsSource = Await Reports.ReportWindow.QueryAsync(_Database,
                "SELECT SequenceBase AS Hour, SequenceIndex, MediaId, EstimatedStartUtc, ItemData FROM LogItems WHERE StationId = @StationId AND MediaItemType = @Commercial AND IsDeleted = 0 AND SequenceBase >= @Now ORDER BY SequenceBase, SequenceIndex",
                New SqlParameter("@StationId", StationId), New SqlParameter("@Commercial", CInt(MediaItemTypes.Commercial)), New SqlParameter("@Now", LogItemSequence.GetSequenceBaseFromUtcDateTime(Date.UtcNow)))}
        End Sub

        ''' <summary>
        ''' Restarting only re-runs the query and swaps in a new grid; there is no other state to
        ''' reset.
        ''' </summary>
        Public Sub RestartTile() Implements IViewTile.RestartTile
            StartTile()
        End Sub

        ''' <summary>
        ''' The grid holds nothing tied to a user, so logging out needs no work here.
        ''' </summary>
        Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        End Sub

        Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        End Sub

        ''' <summary>
        ''' The tile stores no layout settings, so any XML is accepted and ignored.
        ''' </summary>
        Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
            Return True
        End Function

        ''' <summary>
        ''' An empty element keeps the layout format valid while saving nothing.
        ''' </summary>
        Public Function GetXml() As XElement Implements IViewTile.GetXml
            Return New XElement("settings")
        End Function
    End Class
End Namespace
