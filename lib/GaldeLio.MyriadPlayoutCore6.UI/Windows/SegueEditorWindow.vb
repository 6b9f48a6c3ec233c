Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The segue editor in a window of its own.</summary>
    Public Class SegueEditorWindow
        Inherits Window

        ''' <summary>
        ''' Created with the window; DisplaySegue passes its calls to this view.
        ''' </summary>
        Public ReadOnly Property SegEditView As New SegueEditorView

        Sub New()
            ' The title is taken from the view, so the window matches the tile.
            Title = SegEditView.TileTitle
            Content = SegEditView
        End Sub

        ''' <summary>
        ''' Passes straight on to the view, which stops any playing segue before showing the new
        ''' one.
        ''' </summary>
        Public Sub DisplaySegue(item As LogItem, relatedItems As List(Of LogItem))
            SegEditView.DisplaySegue(item, relatedItems)
        End Sub
    End Class
End Namespace
