Imports System.IO
Imports GaldeLio.MyriadDatabaseCore6.MediaImportWizard
Imports GaldeLio.MyriadMediaEngineCore6
Imports NAudio.Wave

''' <summary>The Update Media Info wizard's reading of a file into the stored item.</summary>
Public Class UpdateMediaInfoTests
    <Fact>
    Public Sub TheFileUpdatesTheItemsLengthAndKeepsAllElse()
        Dim file = Path.Combine(Path.GetTempPath(), $"umi-{Guid.NewGuid:N}", "123.wav")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Try
            Using writer As New WaveFileWriter(file, New WaveFormat(8000, 16, 1))
                writer.Write(New Byte(31999) {}, 0, 32000)
            End Using
            Dim item As New MediaItem With {.MediaId = 123, .Title = "Song", .MediaLocation = "M:\Media\123.wav", .Duration = TimeSpan.FromMinutes(3)}
            item.ArtistNames.Add("Artist")
            item.Intro.End = TimeSpan.FromSeconds(1)
            Assert.True(MediaImporter.UpdateItemFromFile(item, file))
            Assert.Equal(TimeSpan.FromSeconds(2), item.TotalLength)
            Assert.Equal(AudioFormat.FormatTypeEnum.wav, item.AudioFormat.FormatType)
            Assert.Equal("Song", item.Title)
            Assert.Equal("M:\Media\123.wav", item.MediaLocation)
            Assert.Equal({"Artist"}, item.ArtistNames)
            Assert.Equal(TimeSpan.FromSeconds(1), item.Intro.End)
            ' A file that can't be read leaves the item as it was.
            Assert.False(MediaImporter.UpdateItemFromFile(item, file & ".missing.wav"))
            Assert.Equal(TimeSpan.FromSeconds(2), item.TotalLength)
        Finally
            Directory.Delete(Path.GetDirectoryName(file), True)
        End Try
    End Sub
End Class
