Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6.UI
    ''' <summary>The media wall: every media item of the database, by Media ID.</summary>
    Public Class MediaBrowserWindow
        Inherits Window

        Private ReadOnly _Grid As New DataGrid With {.IsReadOnly = True, .AutoGenerateColumns = False}

        ''' <summary>Shown to choose an item: a double click chooses the selected one and closes.</summary>
        Public Property IsChooser As Boolean

        ''' <summary>
        ''' Nothing when no row is selected or when the selected row is not a MediaItem.
        ''' </summary>
        Public ReadOnly Property SelectedItem As MediaItem
            Get
                Return TryCast(_Grid.SelectedItem, MediaItem)
            End Get
        End Property

        Public Sub New(database As MyriadDatabase, selectedMediaId As Integer)
            Title = $"MediaWall - {database.DatabaseName}"
            Width = 720
            Height = 520
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            ' Each header is the property's own name and also its binding path, so renaming a
            ' MediaItem property changes both the header and the binding.
            For Each column In {NameOf(MediaItem.MediaId), NameOf(MediaItem.Title), NameOf(MediaItem.ItemType), NameOf(MediaItem.TotalLength), NameOf(MediaItem.ExternalReference)}
                _Grid.Columns.Add(New DataGridTextColumn With {.Header = column, .Binding = New Data.Binding(column)})
            Next
            Content = _Grid
            ' Setting DialogResult to True ends ShowDialog with True, so a double click only
            ' closes the window when it is shown as a chooser and a row is selected; otherwise the
            ' double click does nothing.
            AddHandler _Grid.MouseDoubleClick, Sub() If IsChooser AndAlso SelectedItem IsNot Nothing Then DialogResult = True
            AddHandler Loaded, Async Sub()
                                   ' The media is read only once the window has loaded, so the
                                   ' window appears first and fills afterwards; the range runs
                                   ' from id 1 up to database.MaxMediaId.
                                   Dim items = Await database.Media.ReadItemsRangeAsync(1, database.MaxMediaId, 0, 0, False, MediaItemAdditionalInfoEnum.None, MediaItemExtraInfoEnum.None, False)
                                   _Grid.ItemsSource = items
                                   ' The requested item is found by MediaId; when no item matches,
                                   ' nothing is selected and nothing is scrolled to.
                                   _Grid.SelectedItem = items.FirstOrDefault(Function(i) i.MediaId = selectedMediaId)
                                   If _Grid.SelectedItem IsNot Nothing Then _Grid.ScrollIntoView(_Grid.SelectedItem)
                               End Sub
        End Sub
    End Class
End Namespace
