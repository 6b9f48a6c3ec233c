Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>
    ''' The quick play tile: media found by Media ID or title and played (Enter, or a double click)
    ''' or cued at once, through the program's quick play.
    ''' </summary>
    Public Class QuickPlayView
        Inherits ViewTileBase
        Implements IViewTileDatabase

        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback

        Private ReadOnly _SearchBox As New TextBox
        Private _Found As New List(Of MediaItem)

        Sub New()
            Dim cueButton As New Button With {.Content = "Cue"}
            AddHandler cueButton.Click, Async Sub() Await QuickPlayAsync(False)
            AddHandler _SearchBox.KeyDown, Async Sub(sender, e)
                                               If e.Key <> Input.Key.Enter Then Return
                                               Await FindAsync(_SearchBox.Text)
                                               Await QuickPlayAsync(True)
                                           End Sub
            AddHandler Lines.MouseDoubleClick, Async Sub() Await QuickPlayAsync(True)
            AddToTile(cueButton, Dock.Bottom)
            AddToTile(_SearchBox, Dock.Top)
        End Sub

        ''' <summary>The station's items whose Media ID is the text, or whose title holds it; the first is selected.</summary>
        Public Async Function FindAsync(text As String) As Task
            If MyriadDatabase Is Nothing Then Return
            Dim items = Await MyriadDatabase.Media.ReadItemsRangeAsync(1, MyriadDatabase.MaxMediaId, StationId, 0, True, MyriadCore6.MediaItemAdditionalInfoEnum.None, MediaItemExtraInfoEnum.None, False)
            _Found = If(items, New MediaItems).Where(Function(i) i.MediaId.ToString = text.Trim OrElse If(i.Title, "").IndexOf(text.Trim, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList
            Lines.ItemsSource = GetDetails.ToList
            Lines.SelectedIndex = If(_Found.Count > 0, 0, -1)
        End Function

        ''' <summary>Plays (or cues) the selected item on a free player; the player's reference, 0 when none took it.</summary>
        Public Async Function QuickPlayAsync(play As Boolean) As Task(Of Integer)
            If AppCallback Is Nothing OrElse Lines.SelectedIndex < 0 OrElse Lines.SelectedIndex >= _Found.Count Then Return 0
            Dim params As New QuickPlayParams(_Found(Lines.SelectedIndex), QuickPlayMediaModeEnum.Normal, MediaEngCoreShared.PlayMediaSourceEnum.UnknownIgnored, PlayerOrderSettings.ItemTypesEnum.Undefined)
            Return Await If(play, AppCallback.QuickPlayMediaItemAsync(Me, params, False), AppCallback.QuickCueMediaItemAsync(Me, params, False))
        End Function

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            Return _Found.Select(Function(i) $"{i.MediaId}  {i.Title}  {i.TotalLength:hh\:mm\:ss}")
        End Function
    End Class
End Namespace
