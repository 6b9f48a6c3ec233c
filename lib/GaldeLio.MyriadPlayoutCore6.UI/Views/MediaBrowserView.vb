Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media browser tile: a station's media items, browsed by category.</summary>
    Public Class MediaBrowserView
        Inherits ViewTileBase
        Implements IViewTileDatabase

        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback

        Private _Items As New List(Of MediaItem)
        Private _Categories As New List(Of StationAttribute)

        ''' <summary>Reads the station's categories and media items.</summary>
        Public Overrides Async Sub StartTile()
            ' StartTile is an Async Sub, so callers cannot await it. Without a database, the tile
            ' keeps its empty lists.
            If MyriadDatabase Is Nothing Then Return
            ' Categories are read for AttributesStationId, while items are read for StationId,
            ' which may be the locked station. A Nothing result becomes an empty list.
            _Categories = If(Await MyriadDatabase.ReadStationAttributesAsync(AttributesStationId, MyriadCore6.MediaItemTypes.All, AttributeTypeInfo.AttributesTypeEnum.Category, True), New List(Of StationAttribute))
            ' Reads every media id from 1 to MaxMediaId, and the display is refreshed only after
            ' both reads finish.
            _Items = If((Await MyriadDatabase.Media.ReadItemsRangeAsync(1, MyriadDatabase.MaxMediaId, StationId, 0, True, MyriadCore6.MediaItemAdditionalInfoEnum.None, MediaItemExtraInfoEnum.None, False))?.ToList, New List(Of MediaItem))
            RefreshDetails()
        End Sub

        ''' <summary>The name of the item's category at the tile's station; "" when it has none.</summary>
        Private Function CategoryOf(item As MediaItem) As String
            ' The number is Nothing when the item has no category attribute at the attribute
            ' station. The lookup then uses 0.
            Dim number = item.Attributes.FirstOrDefault(Function(a) a.StationId = AttributesStationId AndAlso a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category)?.AttributeNumber
            ' A category is matched on both item type and number. When no category matches, the
            ' name is "", which places the item in the "" group.
            Return If(_Categories.FirstOrDefault(Function(c) c.ItemType = item.ItemType AndAlso c.AttributeNumber = If(number, 0))?.Description, "")
        End Function

        ''' <summary>Each category, then its items.</summary>
        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            ' Items are grouped by category name and the groups are sorted by name, so "" comes
            ' first. Each group gives a header such as "[Rock]", followed by "  12  Title" lines
            ' in _Items order.
            Return _Items.GroupBy(AddressOf CategoryOf).OrderBy(Function(g) g.Key).SelectMany(Function(g) {$"[{g.Key}]"}.Concat(g.Select(Function(i) $"  {i.MediaId}  {i.Title}")))
        End Function
    End Class
End Namespace
