Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile that asks for an item to be previewed (in the preview window, or loaded into a player).</summary>
    Public Interface IViewTileMediaPreviewSource
        Inherits IViewTile

        Class PreviewMediaItemEventArgs
            Inherits EventArgs

            Public Property StationId As Integer
            Public Property MediaId As Integer
            ''' <summary>The item itself, where the tile holds one.</summary>
            Public Property Item As Object
            Public Property ForcePopupWindow As Boolean

            Public Sub New(stationId As Integer, mediaId As Integer)
                Me.StationId = stationId
                Me.MediaId = mediaId
            End Sub
        End Class

        Event PreviewMediaItem(sender As Object, e As PreviewMediaItemEventArgs)
    End Interface
End Namespace
