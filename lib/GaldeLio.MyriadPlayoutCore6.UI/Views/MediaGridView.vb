Imports Prism.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The media grid tile: a station's media items, one of them selected, jumped to by id.</summary>
    Public Class MediaGridView
        Inherits ViewTileBase
        Implements IViewTileQae, IViewTileDatabase, IViewTilePreferences

        ''' <summary>The grid's items and the selected one.</summary>
        Public Class MediaGridItems
            ''' <summary>
            ''' StartTile replaces the whole list, and JumpToMediaId may append to it.
            ''' </summary>
            Public Property Items As New List(Of MediaItem)
            Public Property SelectedIndex As Integer = -1

            Public ReadOnly Property SelectedMediaId As Integer
                Get
                    ' Any out-of-range index, including -1, gives 0 and counts as no selection.
                    ' After StartTile, an id of 0 finds no item unless an item's MediaId is 0.
                    Return If(SelectedIndex >= 0 AndAlso SelectedIndex < Items.Count, Items(SelectedIndex).MediaId, 0)
                End Get
            End Property
        End Class

        Public Property Qae As QnxtAudioEngine Implements IViewTileQae.Qae
        Public Property StationRecentInfo As StationRecentInformation Implements IViewTileQae.StationRecentInfo
        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        ''' <summary>
        ''' ResetPreferences replaces this with a new default instance rather than editing it.
        ''' </summary>
        Public Property TilePreferences As TilePreferencesBase = New MediaGridTilePreferences Implements IViewTilePreferences.TilePreferences

        Public ReadOnly Property AllViewModelItems As New MediaGridItems
        ''' <summary>
        ''' Moves the selection one item down and wraps from the last item to the first.
        ''' </summary>
        Public ReadOnly Property ScrollItemDownCommand As New DelegateCommand(Sub() MoveSelection(1))

        Public Sub ResetPreferences() Implements IViewTilePreferences.ResetPreferences
            TilePreferences = New MediaGridTilePreferences
        End Sub

        ''' <summary>Selects the item with this id, adding it to the grid (read from the database) when the grid doesn't hold it.</summary>
        Public Sub JumpToMediaId(mediaId As Integer)
            ' The grid is searched first, and the database is read only for an id the grid does
            ' not hold.
            Dim index = AllViewModelItems.Items.FindIndex(Function(i) i.MediaId = mediaId)
            If index < 0 Then
                ' This read is synchronous. With no database, or no item for the id, the method
                ' returns and the selection stays as it was.
                Dim item = MyriadDatabase?.Media.ReadItem(mediaId, True)
                If item Is Nothing Then Return
                ' The item is appended, so its index is the last position.
                AllViewModelItems.Items.Add(item)
                index = AllViewModelItems.Items.Count - 1
            End If
            AllViewModelItems.SelectedIndex = index
            RefreshDetails()
        End Sub

        ''' <summary>Reads the database's media items for the station, keeping the one selected.</summary>
        Public Overrides Async Sub StartTile()
            If MyriadDatabase Is Nothing Then Return
            ' The selection is remembered by id rather than index, because the list is replaced
            ' and positions may change.
            Dim selectedId = AllViewModelItems.SelectedMediaId
            Dim items = Await MyriadDatabase.Media.ReadItemsRangeAsync(1, MyriadDatabase.MaxMediaId, StationId, 0, True, MyriadCore6.MediaItemAdditionalInfoEnum.None, MediaItemExtraInfoEnum.None, False)
            AllViewModelItems.Items = If(items?.ToList, New List(Of MediaItem))
            ' FindIndex gives -1 when the remembered item is gone, which clears the selection.
            AllViewModelItems.SelectedIndex = AllViewModelItems.Items.FindIndex(Function(i) i.MediaId = selectedId)
            RefreshDetails()
        End Sub

        Private Sub MoveSelection(offset As Integer)
            If AllViewModelItems.Items.Count = 0 Then Return
            ' Adding Count before Mod keeps the result non-negative. With 5 items, index 4 and
            ' offset 1 give (4+1+5) Mod 5 = 0. From no selection (-1), offset 1 gives index 0.
            AllViewModelItems.SelectedIndex = (AllViewModelItems.SelectedIndex + offset + AllViewModelItems.Items.Count) Mod AllViewModelItems.Items.Count
            RefreshDetails()
        End Sub

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            ' The selected position is compared by index, and that line is marked with "> ".
            Return AllViewModelItems.Items.Select(Function(i, n) $"{If(n = AllViewModelItems.SelectedIndex, "> ", "")}{i.MediaId}  {i.Title}")
        End Function
    End Class
End Namespace
