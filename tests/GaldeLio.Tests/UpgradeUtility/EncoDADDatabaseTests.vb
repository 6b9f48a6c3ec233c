Imports System.IO
Imports System.Text
Imports GaldeLio.MyriadDatabaseCore6

''' <summary>
''' Writes small dBASE tables into a fresh temp folder, then expects EncoDADDatabase to read groups
''' and cuts, locate audio and turn a cut into import settings.
''' </summary>
Public Class EncoDADDatabaseTests

    ''' <summary>Writes a dBASE III table: fields as (name, type, width), rows as padded texts; a row starting with "*" is deleted.</summary>
    Private Shared Sub WriteDbf(path As String, fields As (Name As String, Type As Char, Width As Integer)(), rows As String()())
        ' One leading byte per record holds the deleted flag; for the cuts table that is 1 +
        ' 8+20+20+8+8+8+8 = 81.
        Dim recordLength = 1 + fields.Sum(Function(f) f.Width)
        Using writer As New BinaryWriter(File.Create(path))
            ' Version byte 3, followed by three last-update bytes.
            writer.Write(CByte(3)) : writer.Write({CByte(124), CByte(1), CByte(1)})
            ' Record count as a 32-bit number, then the header length: 32 header bytes, 32 per
            ' field and 1 terminator, so 257 for the seven cut fields.
            writer.Write(rows.Length) : writer.Write(CShort(32 + 32 * fields.Length + 1)) : writer.Write(CShort(recordLength))
            ' 1+3+4+2+2 bytes so far plus these 20 reserved bytes fill the 32-byte header.
            writer.Write(New Byte(19) {})
            For Each f In fields
                ' An 11-byte zero-padded name, so a field name longer than 11 characters makes
                ' CopyTo throw.
                Dim name(10) As Byte
                Encoding.ASCII.GetBytes(f.Name).CopyTo(name, 0)
                ' Each descriptor is 11 name bytes, 1 type, 4 reserved, 1 width, 1 decimal count
                ' and 14 reserved, 32 in all, which is what the header length above assumes.
                writer.Write(name) : writer.Write(CByte(AscW(f.Type))) : writer.Write(New Byte(3) {})
                writer.Write(CByte(f.Width)) : writer.Write(CByte(0)) : writer.Write(New Byte(13) {})
            Next
            ' 0x0D ends the field descriptors.
            writer.Write(CByte(&HD))
            For Each row In rows
                ' A deleted row carries an extra "*" in front of its values, so its field values
                ' are read one place later.
                Dim deleted = row(0) = "*"
                writer.Write(CByte(AscW(If(deleted, "*"c, " "c))))
                For i = 0 To fields.Length - 1
                    Dim value = row(If(deleted, i + 1, i))
                    ' Numeric fields are right-aligned and all other fields left-aligned within
                    ' their width.
                    writer.Write(Encoding.ASCII.GetBytes(If(fields(i).Type = "N"c, value.PadLeft(fields(i).Width), value.PadRight(fields(i).Width))))
                Next
            Next
            ' 0x1A ends the file.
            writer.Write(CByte(&H1A))
        End Using
    End Sub

    <Fact>
    Public Sub CutsAndGroupsReadFromDbfIntoImportParameters()
        Dim folder = Path.Combine(Path.GetTempPath(), $"dad-{Guid.NewGuid:N}")
        Directory.CreateDirectory(folder)
        Try
            WriteDbf(Path.Combine(folder, "GROUPS.DBF"), {("GROUP", "C"c, 8), ("DESCRIPT", "C"c, 20)}, {New String() {"ROCK", "Rock music"}})
            ' The two file names differ in case, and both tables are expected to be found.
            WriteDbf(Path.Combine(folder, "cuts.dbf"), {("CUT", "C"c, 8), ("TITLE", "C"c, 20), ("ARTIST", "C"c, 20), ("GROUP", "C"c, 8), ("INTRO", "N"c, 8), ("EOM", "N"c, 8), ("KILLDATE", "D"c, 8)},
                     {New String() {"1234", "Song", "Singer", "ROCK", "12500", "170000", "20301231"},
                      New String() {"*", "9999", "Gone", "", "", "0", "0", ""},
                      New String() {"77", "Jingle", "", "", "", "", ""}})
            ' Only cut 1234 has a WAV file, so GetCutAudioFile is expected to return its path and
            ' Nothing for cut 77.
            File.WriteAllBytes(Path.Combine(folder, "1234.WAV"), {0})

            Dim database As New EncoDADDatabase(folder, Nothing)
            Assert.Equal("Rock music", database.ReadGroups().Single.DESCRIPT)
            Dim cuts = database.ReadCuts()
            Assert.Equal({"1234", "77"}, cuts.Select(Function(c) c.CUT).ToArray)
            Assert.Equal("ROCK", cuts(0).GROUP)
            Assert.Equal(Path.Combine(folder, "1234.WAV"), database.GetCutAudioFile(cuts(0)))
            Assert.Null(database.GetCutAudioFile(cuts(1)))

            ' INTRO and EOM are milliseconds (12500 becomes 12.5 s). KILLDATE 20301231 becomes a
            ' UTC end date that converts back to local midnight on that day.
            With database.CreateImportParams(cuts(0)).Settings
                Assert.Equal("Song", .ForceItemTitle)
                Assert.Equal({"Singer"}, .ForceArtistNames.ToArray)
                Assert.Equal(TimeSpan.FromMilliseconds(12500), .ForceIntroEnd.Value)
                Assert.Equal(TimeSpan.FromMilliseconds(170000), .ForceExtro.Value)
                Assert.Equal(New Date(2030, 12, 31), .ForceEndDateUtc.Value.ToLocalTime)
            End With
            ' Cut 77 has blank artist, intro and kill date, which are expected to give Nothing
            ' rather than empty values.
            With database.CreateImportParams(cuts(1)).Settings
                Assert.Null(.ForceArtistNames)
                Assert.Null(.ForceIntroEnd)
                Assert.Null(.ForceEndDateUtc)
            End With
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
