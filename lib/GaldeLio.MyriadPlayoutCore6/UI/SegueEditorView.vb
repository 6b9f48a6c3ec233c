Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadDatabaseCore6
Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>
    ''' The segue editor tile: a log item with the items around it, and the transport that runs
    ''' through the segue (its position only; the audio is the engine's players').
    ''' </summary>
    Public Class SegueEditorView
        Inherits UserControl
        Implements IViewTileStation, IViewTileDatabase

        ''' <summary>The segue being edited and its transport.</summary>
        Public Class SegueEditorModel
            Private ReadOnly _Clock As New Stopwatch
            Private _Offset As TimeSpan

            Public Property Item As LogItem
            Public Property RelatedItems As New List(Of LogItem)
            ''' <summary>The item a new voice link is to be recorded after, Nothing when none is asked for.</summary>
            Public Property NewVoiceLinkAfter As LogItem

            Public ReadOnly Property PrimaryActionCommand As New DelegateCommand(Sub() If _Clock.IsRunning Then StopSegueAsync() Else StartPlayback())
            Public ReadOnly Property StartNewVoiceLinkCommand As New DelegateCommand(Sub() NewVoiceLinkAfter = Item)

            Public ReadOnly Property CurrentPosition As TimeSpan
                Get
                    Return _Offset + _Clock.Elapsed
                End Get
            End Property

            Public Sub StartPlayback()
                _Clock.Start()
            End Sub

            Public Function SeekSegueAsync(position As TimeSpan) As Task
                _Offset = position
                If _Clock.IsRunning Then _Clock.Restart() Else _Clock.Reset()
                Return Task.CompletedTask
            End Function

            Public Function StopSegueAsync() As Task
                _Clock.Stop()
                Return Task.CompletedTask
            End Function
        End Class

        Private ReadOnly _List As New ListBox

        Public ReadOnly Property SegueEditor As New SegueEditorModel

        Public Property StationId As Integer Implements IViewTileStation.StationId
        Public Property LockToStationId As Integer = -1 Implements IViewTileStation.LockToStationId
        Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
        Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
        Public ReadOnly Property HasRibbon As Boolean = False Implements IViewTile.HasRibbon
        Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
        Public ReadOnly Property TileTitle As String = "Segue Editor" Implements IViewTile.TileTitle
        Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IViewTile.MetricsWatcher

        Public Sub New()
            _List.DisplayMemberPath = NameOf(LogItem.ItemTitle)
            Content = _List
        End Sub

        ''' <summary>Shows the item with the items around it, the item selected.</summary>
        Public Sub DisplaySegue(item As LogItem, relatedItems As List(Of LogItem))
            SegueEditor.StopSegueAsync()
            SegueEditor.Item = item
            SegueEditor.RelatedItems = If(relatedItems, New List(Of LogItem))
            _List.ItemsSource = If(SegueEditor.RelatedItems.Contains(item), SegueEditor.RelatedItems, New List(Of LogItem) From {item})
            _List.SelectedItem = item
        End Sub

        Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        End Sub

        Public Sub StartTile() Implements IViewTile.StartTile
        End Sub

        Public Sub RestartTile() Implements IViewTile.RestartTile
        End Sub

        Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
            SegueEditor.StopSegueAsync()
        End Sub

        Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
            Return True
        End Function

        Public Function GetXml() As XElement Implements IViewTile.GetXml
            Return New XElement("settings")
        End Function
    End Class

    ''' <summary>The segue editor in a window of its own.</summary>
    Public Class SegueEditorWindow
        Inherits Window

        Public ReadOnly Property SegEditView As New SegueEditorView

        Public Sub New()
            Title = "Segue Editor"
            Width = 800
            Height = 400
            Content = SegEditView
        End Sub

        Public Sub DisplaySegue(item As LogItem, relatedItems As List(Of LogItem))
            SegEditView.DisplaySegue(item, relatedItems)
        End Sub
    End Class
End Namespace
