Imports System.IO
Imports System.Threading.Tasks
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' A set of favourites: NumberFavourites slots, each a media item of the Myriad database or
    ''' none, kept in an XML file (&lt;favouritesSet title&gt; with &lt;favourite index mediaId/&gt;).
    ''' </summary>
    Public Class FavouritesSet
        ''' <summary>
        ''' A fixed slot count: the constructor creates slots 1 to 20, and FavouritesModel walks the
        ''' same range for the device keys.
        ''' </summary>
        Public Const NumberFavourites As Integer = 20

        Public Class FavouriteChangedEventArgs
            Inherits EventArgs
            Public Property Index As Integer
            Public Property MediaItem As MediaItem
        End Class

        Public Event FavouriteChanged(sender As FavouritesSet, e As FavouriteChangedEventArgs)

        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _StationId As Integer

        Public Property Title As String = ""
        Public Property Filename As String = ""
        Public Property SetType As DbCoreShared.FavouritesTypeEnum
        Public Property ItemReference As Integer
        Public ReadOnly Property FavouritesList As New List(Of FavouriteItemViewModel)

        ''' <summary>A set read back from JSON (the REST API, the hub): its slots are the ones it was sent with.</summary>
        <JsonConstructor>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Starts with every slot empty; ItemReference stays 0 unless given, and FavouritesModel
        ''' passes the file's position in its list.
        ''' </summary>
        Public Sub New(setType As DbCoreShared.FavouritesTypeEnum, database As MyriadDatabase, stationId As Integer, Optional itemReference As Integer = 0)
            Me.SetType = setType
            _Database = database
            _StationId = stationId
            Me.ItemReference = itemReference
            For index = 1 To NumberFavourites
                FavouritesList.Add(New FavouriteItemViewModel(index, setType, Nothing))
            Next
        End Sub

        ''' <summary>Puts the item (or none) in slot index, from 1.</summary>
        Public Sub SetFavourite(index As Integer, mediaItem As MediaItem)
            ' Indexes outside 1 to the slot count are ignored with no event; index 1 is list
            ' position 0.
            If index < 1 OrElse index > FavouritesList.Count Then Return
            FavouritesList(index - 1).MediaItem = mediaItem
            ' Raised even when the item is unchanged or Nothing.
            RaiseEvent FavouriteChanged(Me, New FavouriteChangedEventArgs With {.Index = index, .MediaItem = mediaItem})
        End Sub

        ''' <summary>Reads the set's title and slots from the file, each item from the database.</summary>
        Public Async Function LoadFromFileAsync(filename As String) As Task(Of BooleanResult)
            Try
                Dim xDoc = XDocument.Load(filename)
                Title = If(xDoc.Root.Attribute("title")?.Value, Path.GetFileNameWithoutExtension(filename))
                Me.Filename = filename
                ' Slots the file doesn't mention keep their previous item, and for a duplicate
                ' index the later element wins.
                For Each element In xDoc.Root.Elements("favourite")
                    ' The explicit XAttribute conversion throws on a missing or non-numeric
                    ' attribute, which ends the load with the earlier slots already filled.
                    Dim index = CInt(element.Attribute("index"))
                    Dim mediaId = CInt(element.Attribute("mediaId"))
                    ' A mediaId of 0 or less, or no database, gives an empty slot without a read;
                    ' the read runs on the thread pool, so later FavouriteChanged events may
                    ' arrive on a pool thread.
                    Dim item = If(_Database Is Nothing OrElse mediaId <= 0, Nothing, Await Task.Run(Function() _Database.Media.ReadItem(mediaId, True)).ConfigureAwait(False))
                    SetFavourite(index, item)
                Next
                Return New BooleanResult(True)
            Catch ex As Exception
                ' Logged silently here; the message travels back in FailMessage for the caller to
                ' report.
                Return New BooleanResult(False, ReportError($"loading the favourites set {filename}", ex, True))
            End Try
        End Function

        Public Function SaveToFile(filename As String) As BooleanResult
            Try
                Dim root As New XElement("favouritesSet", New XAttribute("title", Title))
                ' Empty slots are left out, and loading reads them back as empty.
                For Each item In FavouritesList.Where(Function(i) i.MediaId > 0)
                    root.Add(New XElement("favourite", New XAttribute("index", item.FavouriteIndex), New XAttribute("mediaId", item.MediaId)))
                Next
                ' GetFullPath gives a bare file name a folder, so there is still a directory to
                ' create.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(filename)))
                root.Save(filename)
                ' Filename changes only after a successful save.
                Me.Filename = filename
                Return New BooleanResult(True)
            Catch ex As Exception
                Return New BooleanResult(False, ReportError($"saving the favourites set {filename}", ex, True))
            End Try
        End Function
    End Class
End Namespace
