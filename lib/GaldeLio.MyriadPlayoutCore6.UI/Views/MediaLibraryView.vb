Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>
    ''' The media library tile: a station's media items, found with the search its view model holds
    ''' (by Media ID, title or artist); a selected item goes to SmartInfo when the preferences ask, a
    ''' double click shows its information.
    ''' </summary>
    Public Class MediaLibraryView
        Inherits ViewTileBase
        Implements IViewTileDatabase, IViewTilePreferences, IViewTileSmartInfoSource

        ''' <summary>What the library searches for.</summary>
        Public Class MediaLibraryViewModel
            Public Property SearchMediaParams As New SearchMediaParams
        End Class

        ''' <summary>The search: by default only items allowed at this date and hour are found.</summary>
        Public Class SearchMediaParams
            Public Property BypassDateHourRestrictions As Boolean
            Public Property SearchText As String = ""
        End Class

        Public Event DisplaySmartInfo(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs) Implements IViewTileSmartInfoSource.DisplaySmartInfo
        Public Event DisplayItemInfo(sender As IViewTileSmartInfoSource, e As IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs) Implements IViewTileSmartInfoSource.DisplayItemInfo

        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        Public Property TilePreferences As TilePreferencesBase = New MediaLibraryTilePreferences Implements IViewTilePreferences.TilePreferences
        Public ReadOnly Property ViewModel As New MediaLibraryViewModel

        Private _Found As New List(Of MediaItem)

        Sub New()
            Dim searchBox As New TextBox
            AddHandler searchBox.KeyDown, Async Sub(sender, e)
                                              If e.Key <> Input.Key.Enter Then Return
                                              ViewModel.SearchMediaParams.SearchText = searchBox.Text
                                              Await SearchAsync()
                                          End Sub
            AddHandler Lines.SelectionChanged, Sub() If SelectedItem IsNot Nothing AndAlso TryCast(TilePreferences, MediaLibraryTilePreferences)?.AutoShowSmartInfo Then RaiseEvent DisplaySmartInfo(Me, SelectedItemArgs)
            AddHandler Lines.MouseDoubleClick, Sub() If SelectedItem IsNot Nothing Then RaiseEvent DisplayItemInfo(Me, SelectedItemArgs)
            AddToTile(searchBox, Dock.Top)
        End Sub

        Public Sub ResetPreferences() Implements IViewTilePreferences.ResetPreferences
            TilePreferences = New MediaLibraryTilePreferences
        End Sub

        Public Overrides Async Sub StartTile()
            Await SearchAsync()
        End Sub

        ''' <summary>
        ''' Finds the station's items whose Media ID is the search text, or whose title or artists
        ''' hold it; unless the search bypasses them, only items whose start and end dates allow them now.
        ''' </summary>
        Public Async Function SearchAsync() As Task
            If MyriadDatabase Is Nothing Then Return
            Dim items = Await MyriadDatabase.Media.ReadItemsRangeAsync(1, MyriadDatabase.MaxMediaId, StationId, 0, True, MyriadCore6.MediaItemAdditionalInfoEnum.None, MediaItemExtraInfoEnum.None, False)
            Dim search = ViewModel.SearchMediaParams
            Dim text = search.SearchText.Trim
            Dim now = Date.UtcNow
            _Found = If(items, New MediaItems).Where(Function(i) (text = "" OrElse i.MediaId.ToString = text OrElse
                                                                  {i.Title}.Concat(i.ArtistNames).Any(Function(t) If(t, "").IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0)) AndAlso
                                                                 (search.BypassDateHourRestrictions OrElse (If(i.StartDateUtc, now) <= now AndAlso If(i.EndDateUtc, now) >= now))).ToList
            RefreshDetails()
        End Function

        Private ReadOnly Property SelectedItem As MediaItem
            Get
                Return If(Lines.SelectedIndex >= 0 AndAlso Lines.SelectedIndex < _Found.Count, _Found(Lines.SelectedIndex), Nothing)
            End Get
        End Property

        Private Function SelectedItemArgs() As IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs
            Return New IViewTileSmartInfoSource.DisplaySmartInfoItemEventArgs With {.StationId = StationId, .Item = SelectedItem}
        End Function

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            Return _Found.Select(Function(i) $"{i.MediaId}  {i.Title}  {String.Join(", ", i.ArtistNames)}")
        End Function
    End Class
End Namespace
