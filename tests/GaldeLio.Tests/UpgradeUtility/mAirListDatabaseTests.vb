Imports System.Data.SQLite
Imports System.IO
Imports GaldeLio
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList

''' <summary>
''' Builds a SQLite library and checks how mAirListDatabase reads items, builds and validates
''' attribute mappings, and turns items into import parameters and then a MediaItem.
''' </summary>
Public Class mAirListDatabaseTests

    Private Shared Function MakeDatabase() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), $"mairlist-{Guid.NewGuid:N}.mldb")
        Using connection As New SQLiteConnection($"Data Source={path}")
            connection.Open()
            Using command = connection.CreateCommand()
                ' items holds the title and times in seconds; item_attributes holds name/value
                ' pairs per item; folder_items links items to folders. Item 8 has only a title and
                ' an empty Composer, and only item 7 is in folder Gold.
                command.CommandText = "CREATE TABLE items (idx INTEGER PRIMARY KEY, external_id TEXT, title TEXT, artist TEXT, filename TEXT, duration REAL, cue_in REAL, cue_out REAL, ramp_end REAL, fade_out REAL);
                    CREATE TABLE item_attributes (item INTEGER, name TEXT, value TEXT);
                    CREATE TABLE folders (idx INTEGER PRIMARY KEY, name TEXT);
                    CREATE TABLE folder_items (folder INTEGER, item INTEGER);
                    INSERT INTO items VALUES (7, 'EXT-7', 'Seven', 'Artist', '/m/7.mp3', 180, 2, 178, 17, 172);
                    INSERT INTO items (idx, title) VALUES (8, 'Eight');
                    INSERT INTO item_attributes VALUES (7, 'Composer', 'Someone'), (7, 'Mood', 'Up'), (8, 'Composer', '');
                    INSERT INTO folders VALUES (1, 'Gold');
                    INSERT INTO folder_items VALUES (1, 7);"
                command.ExecuteNonQuery()
            End Using
        End Using
        Return path
    End Function

    <Fact>
    Public Async Function ItemsReadIntoImportParametersThroughMappings() As Task
        Dim path = MakeDatabase()
        Try
            Dim database As New mAirListDatabase(path, Nothing)
            ' InitialiseAsync is called before Tracks is read.
            Await database.InitialiseAsync()
            Dim seven = database.Tracks.Single(Function(t) t.Idx = 7)
            Assert.Equal({"Gold"}, seven.Folders.ToArray)
            ' The attribute is stored as "Mood" but is looked up as "mood", so the lookup ignores
            ' case.
            Assert.Equal("Up", seven.Attributes("mood"))

            database.Mappings = Await database.GetDefaultMappingCollectionAsync(Nothing, New List(Of MediaCustomFieldType) From {New MediaCustomFieldType With {.Id = 3, .Name = "Mood"}}, True)
            Assert.Equal({"Composer", "Mood", "Gold"}, database.Mappings.Mappings.Select(Function(m) m.Source.Name).ToArray)
            Assert.Equal(DestinationAttribute.DestinationTypeEnum.Field, database.Mappings.Mappings(0).Destination.DestinationType)
            Assert.Equal(DestinationAttribute.DestinationTypeEnum.None, database.Mappings.Mappings(2).Destination.DestinationType)
            Assert.True(Await database.ValidateMappingsAsync(database.Mappings, True, False))

            Dim params = database.CreateImportParams(seven, mAirListDatabase.ImportModeEnum.ImportExternalID, False)
            With params.Settings
                Assert.Equal("Seven", .ForceItemTitle)
                Assert.Equal({"Artist"}, .ForceArtistNames.ToArray)
                Assert.Equal("EXT-7", .ForceExternalReference)
                Assert.Equal("Someone", .ForceComposer)
            End With
            ' The item as the import writes it: cue points as positions in the file, the custom field carried.
            Dim item As New MyriadMediaEngineCore6.MediaItem
            ' Applying the parameters turns cue_in 2 and cue_out 178 into the media start and end,
            ' ramp_end 17 into the intro end and fade_out 172 into the extro start, and carries
            ' Mood into custom field 3.
            Call New MyriadMedia(Nothing).ApplyImportParamsToMediaItem(item, params, "")
            Assert.Equal({TimeSpan.FromSeconds(2), TimeSpan.FromSeconds(178)}, {item.MediaLength.Start, item.MediaLength.End})
            Assert.Equal(TimeSpan.FromSeconds(17), item.Intro.End)
            Assert.Equal(TimeSpan.FromSeconds(172), item.Extro.Start)
            Assert.Equal("Up", item.CustomFields(3))
            Dim eight = database.Tracks.Single(Function(t) t.Idx = 8)
            With database.CreateImportParams(eight, mAirListDatabase.ImportModeEnum.ImportExternalReference, True)
                ' The third argument True marks the import as header only.
                Assert.True(.IsHeaderOnlyImport)
                Assert.Equal("8", .Settings.ForceExternalReference)
                ' Item 8's empty Composer is expected to give Nothing, not an empty string.
                Assert.Null(.Settings.ForceComposer)
            End With
            Assert.Null(database.CreateImportParams(eight, mAirListDatabase.ImportModeEnum.ImportMediaIDs, False).Settings.ForceExternalReference)

            ' Once folder Gold maps to category attribute 4, members of that folder (item 7) get
            ' that attribute and non-members (item 8) get no attributes at all.
            With database.Mappings.Mappings(2).Destination
                .DestinationType = DestinationAttribute.DestinationTypeEnum.Attribute
                .MediaAttribute = New StationAttribute(0, MyriadCore6.MediaItemTypes.Song, MyriadMediaEngineCore6.AttributeTypeInfo.AttributesTypeEnum.Category, 4, "Gold")
            End With
            Assert.Equal(4, database.CreateImportParams(seven, mAirListDatabase.ImportModeEnum.ImportMediaIDs, False).Settings.ForceAttributes.Single.AttributeNumber)
            Assert.Null(database.CreateImportParams(eight, mAirListDatabase.ImportModeEnum.ImportMediaIDs, False).Settings.ForceAttributes)
        Finally
            ' The pooled connections are cleared so the SQLite file can be deleted.
            SQLiteConnection.ClearAllPools()
            File.Delete(path)
        End Try
    End Function

    <Fact>
    Public Async Function MappingsWithoutDestinationOrToOneFieldTwiceAreInvalid() As Task
        Dim field As New MediaCustomFieldType With {.Name = "Composer"}
        Dim mappings As New AttributeMappingCollection
        mappings.Mappings.Add(New AttributeMapping With {.Source = New mAirListAttribute With {.Name = "A"}, .Destination = New DestinationAttribute With {.DestinationType = DestinationAttribute.DestinationTypeEnum.Field, .MediaField = field}})
        mappings.Mappings.Add(New AttributeMapping With {.Source = New mAirListAttribute With {.Name = "B"}, .Destination = New DestinationAttribute With {.DestinationType = DestinationAttribute.DestinationTypeEnum.Field, .MediaField = field}})
        mappings.Mappings.Add(New AttributeMapping With {.Source = New mAirListAttribute With {.Name = "C"}, .Destination = New DestinationAttribute With {.DestinationType = DestinationAttribute.DestinationTypeEnum.Attribute}})
        ' The file does not exist and is never opened; validation here works only on the mappings
        ' passed in.
        Dim database As New mAirListDatabase("unused.mldb", Nothing)
        Assert.False(Await database.ValidateMappingsAsync(mappings, True, False))
        Assert.Null(mappings.Mappings(0).ValidationMessage)
        Assert.Contains("more than once", mappings.Mappings(1).ValidationMessage)
        Assert.Contains("no attribute", mappings.Mappings(2).ValidationMessage)
    End Function
End Class
