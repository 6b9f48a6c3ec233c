Imports System.Data
Imports System.Reflection
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json

Public Class MyriadMediaTests

    <Fact>
    Public Sub ItemWithArtistsReadsBackFromItsRow()
        Dim item As New MediaItem With {.MediaId = 7, .Title = "Seven"}
        item.AddArtist(0, "First")
        item.AddArtist(0, "Second")
        ' The row as WriteItem writes it (ItemData is the item as JSON), read as ReadItem reads it.
        Dim table As New DataTable
        table.Columns.Add("MediaId", GetType(Integer))
        table.Columns.Add("ItemData", GetType(String))
        table.Rows.Add(7, JsonConvert.SerializeObject(item))
        Using reader = table.CreateDataReader()
            reader.Read()
            Dim readItemRow = GetType(MyriadMedia).GetMethod("ReadItemRow", BindingFlags.NonPublic Or BindingFlags.Static)
            Dim copy = CType(readItemRow.Invoke(Nothing, {reader}), MediaItem)
            Assert.Equal({"First", "Second"}, copy.Artists.Select(Function(a) a.ArtistName).ToArray)
            Assert.Equal("Seven", copy.Title)
            ' New artists in their place, as REST Media.SetItemTitling and a myriad:// link give them.
            copy.Artists.Clear()
            copy.AddArtist(0, "New")
            Assert.Equal({"New"}, copy.ArtistNames.ToArray)
        End Using
    End Sub
End Class
