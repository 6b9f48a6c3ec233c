Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The segue editor tile: the station's log item being edited and the items around it.</summary>
    Partial Public Class SegueEditorView
        Inherits ViewTileBase
        Implements IViewTileDatabase, IViewTileEngine

        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        Public Property MediaEngine As MyriadMediaEngineCore6.MediaEngine Implements IViewTileEngine.MediaEngine
        Public Property PadMediaList As MyriadMediaEngineCore6.MediaList Implements IViewTileEngine.PadMediaList

        ''' <summary>
        ''' Created in the constructor with this view, so the editor's status changes and refreshes
        ''' come back to this tile.
        ''' </summary>
        Public ReadOnly Property SegueEditor As SegueEditor

        Sub New()
            SegueEditor = New SegueEditor(Me)
        End Sub

        Public Sub DisplaySegue(item As LogItem, relatedItems As List(Of LogItem))
            SegueEditor.DisplaySegue(item, relatedItems)
        End Sub

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            ' The edited item is matched by reference, not by value, and marked with "> "; every
            ' other related item shows its title alone.
            Return SegueEditor.RelatedItems.Select(Function(i) $"{If(i Is SegueEditor.Item, "> ", "")}{i.ItemTitle}")
        End Function

        Public Overrides Sub StopTile(unloading As Boolean)
            ' Playback stops whenever the tile stops, whether or not it is unloading; the close is
            ' not awaited.
            SegueEditor.StopSegueAsync()
        End Sub
    End Class
End Namespace
