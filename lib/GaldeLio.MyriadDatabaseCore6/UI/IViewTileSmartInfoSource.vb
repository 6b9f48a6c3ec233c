Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A tile whose selected item the SmartInfo display (or the item information) shows.</summary>
    Public Interface IViewTileSmartInfoSource
        Inherits IViewTile

        Class DisplaySmartInfoItemEventArgs
            Inherits EventArgs

            Public Property EngineIndex As Integer
            Public Property StationId As Integer
            ''' <summary>A media or log item, or its view model.</summary>
            Public Property Item As Object
        End Class

        Event DisplaySmartInfo(sender As IViewTileSmartInfoSource, e As DisplaySmartInfoItemEventArgs)
        Event DisplayItemInfo(sender As IViewTileSmartInfoSource, e As DisplaySmartInfoItemEventArgs)
    End Interface
End Namespace
