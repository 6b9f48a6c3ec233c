Imports System.Data.SqlClient
Imports System.IO
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>What a new database's initial setup fills in: where its song categories come from.</summary>
    Public Class InitialDatabaseSetupParams
        ''' <summary>
        ''' Only UseExistingSongCategories and ImportFromNaturalMusic make
        ''' RunInitialDatabaseSetupAsync read any categories.
        ''' </summary>
        Public Property DefaultSongCategorySets As MyriadDatabase.DefaultSongCategorySets
        ''' <summary>
        ''' Read only when DefaultSongCategorySets is ImportFromNaturalMusic.
        ''' </summary>
        Public Property ImportNaturalMusicConnectionString As String
        ''' <summary>
        ''' Read only under UseExistingSongCategories; an empty value there writes no categories.
        ''' </summary>
        Public Property ImportCategoriesDatabaseFilename As String
    End Class

    Partial Public Class OpenDatabaseParams
        ''' <summary>
        ''' Lets the properties be set through an initializer; AllowPrompts and SilentMode then stay
        ''' False.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>The schedule's default records are not made on opening (the setup wizard makes them).</summary>
        Public Property BypassScheduleDefaultCreation As Boolean
    End Class

    ''' <summary>A new database's setup: its station, song categories, enabler code and log exports.</summary>
    Partial Public Class MyriadDatabase
        ''' <summary>
        ''' RunInitialDatabaseSetupAsync acts on only two of these values. NoSongCategories and
        ''' ImportSongCategories leave the category list empty but still mark the setup complete.
        ''' </summary>
        Public Enum DefaultSongCategorySets
            UseExistingSongCategories
            NoSongCategories
            ImportSongCategories
            ImportFromNaturalMusic
        End Enum

        Private Const STATION_NAME_KEY As String = "Station.Name"

        ''' <summary>
        ''' Makes a Myriad database on the server with its first station (0), named after the
        ''' database. False (reported unless silent) when it can't be made.
        ''' </summary>
        Public Shared Function CreateDatabase(databaseName As String, serverConnectionString As String, silentMode As Boolean) As Boolean
            ' If the database can't be made, nothing more is done and nothing more is reported.
            If Not Databases.CreateDatabase(serverConnectionString, databaseName, DatabaseDescription.DatabaseTypeEnum.MyriadDatabase, silentMode) Then Return False
            ' A fresh instance holds just the name and server connection string, and station 0 is
            ' written through it.
            Dim database As New MyriadDatabase With {.DatabaseName = databaseName, .ServerConnectionString = serverConnectionString}
            ' WriteStationInfo always reports silently, so silentMode does not cover a failure at
            ' this step. The result is that write's result.
            Return database.WriteStationInfo(New StationInfo With {.StationId = 0, .StationName = databaseName, .StationType = StationInfo.StationTypeEnum.PlayoutFull})
        End Function

        ''' <summary>The station's row of the Stations table with its call sign and API key settings; Nothing when it has none. It is read each time (nothing is cached).</summary>
        Public Async Function ReadStationInfoAsync(stationId As Integer, Optional silentMode As Boolean = False, Optional disableCaching As Boolean = False) As Task(Of StationInfo)
            Try
                Using connection = Await GetConnectionAsync()
                    ' Only the name, tagline and logo come from the Stations row. The call sign
                    ' and API key come from the in-memory DatabaseSettings, so they match what was
                    ' last loaded or written there. disableCaching is not used.
                    Using command As New SqlCommand("SELECT StationName, Tagline, LogoFilename FROM Stations WHERE StationId = @StationId", connection)
                        command.Parameters.AddWithValue("@StationId", stationId)
                        Using reader = Await command.ExecuteReaderAsync()
                            If Not Await reader.ReadAsync() Then Return Nothing
                            Return WithTypeAndParent(New StationInfo With {
                                .StationId = stationId,
                                .StationName = DatabaseMethods.SafeItem(reader, "StationName", ""),
                                .Tagline = DatabaseMethods.SafeItem(reader, "Tagline", ""),
                                .LogoFilename = DatabaseMethods.SafeItem(reader, "LogoFilename", ""),
                                .CallSign = If(CStr(DatabaseSettings.Setting("Station.CallSign", stationId)), ""),
                                .BRApiKey = If(CStr(DatabaseSettings.Setting("Station.BRApiKey", stationId)), "")})
                        End Using
                    End Using
                End Using
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ' Only SqlException and InvalidOperationException become Nothing; other exceptions
                ' reach the caller.
                ReportError($"reading station {stationId}", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>Adds or updates the station's row, and keeps its call sign, API key and type as its settings.</summary>
        Public Function WriteStationInfo(info As StationInfo) As Boolean
            Try
                Using connection = GetConnection()
                    ' The UPDATE falls through to the INSERT when no row matched (@@ROWCOUNT 0),
                    ' so one batch both adds and updates. Each of the three per-station setting
                    ' names is deleted and then inserted, leaving one row per name.
                    Using command As New SqlCommand("UPDATE Stations SET StationName = @StationName, Tagline = @Tagline, LogoFilename = @LogoFilename WHERE StationId = @StationId; " &
                                                    "IF @@ROWCOUNT = 0 INSERT INTO Stations (StationId, StationName, Tagline, LogoFilename) VALUES (@StationId, @StationName, @Tagline, @LogoFilename); " &
                                                    "DELETE FROM Settings WHERE SettingName IN (@CallSignName, @ApiKeyName, @TypeName); " &
                                                    "INSERT INTO Settings (SettingName, SettingValue) VALUES (@CallSignName, @CallSign), (@ApiKeyName, @ApiKey), (@TypeName, @Type)", connection)
                        command.Parameters.AddWithValue("@StationId", info.StationId)
                        command.Parameters.AddWithValue("@StationName", If(info.StationName, ""))
                        command.Parameters.AddWithValue("@Tagline", If(info.Tagline, ""))
                        command.Parameters.AddWithValue("@LogoFilename", If(info.LogoFilename, ""))
                        command.Parameters.AddWithValue("@CallSignName", DatabaseSettings.SettingName("Station.CallSign", info.StationId))
                        command.Parameters.AddWithValue("@CallSign", If(info.CallSign, ""))
                        command.Parameters.AddWithValue("@ApiKeyName", DatabaseSettings.SettingName("Station.BRApiKey", info.StationId))
                        command.Parameters.AddWithValue("@ApiKey", If(info.BRApiKey, ""))
                        command.Parameters.AddWithValue("@TypeName", DatabaseSettings.SettingName("Station.Type", info.StationId))
                        ' Written with the invariant culture, so the stored number does not depend
                        ' on the computer's regional settings.
                        command.Parameters.AddWithValue("@Type", CInt(info.StationType).ToString(Globalization.CultureInfo.InvariantCulture))
                        command.ExecuteNonQuery()
                    End Using
                End Using
                ' The in-memory settings and Stations map change only after the batch has
                ' succeeded. If the SQL fails, both stay as they were and still match the
                ' database.
                DatabaseSettings.Setting("Station.CallSign", info.StationId) = info.CallSign
                DatabaseSettings.Setting("Station.BRApiKey", info.StationId) = info.BRApiKey
                DatabaseSettings.Setting("Station.Type", info.StationId) = CInt(info.StationType)
                ' Adds the station to the map, or replaces the entry already there.
                Stations(info.StationId) = info
                Return True
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ' Failures are always reported silently, whatever the caller wants.
                ReportError($"writing station {info.StationId}", ex, True)
                Return False
            End Try
        End Function

        ''' <summary>Where the station's logo is kept: Stations\Station{id}Logo.png in the data folder.</summary>
        Public Function GetStationLogoFilename(stationId As Integer) As String
            ' Example: station 3 gives <Data>\Stations\Station3Logo.png. Nothing checks that the
            ' file exists.
            Return Path.Combine(FileLocations.Data, "Stations", $"Station{stationId}Logo.png")
        End Function

        ''' <summary>
        ''' The station's enabler code as the database holds it (settings Station.EnablerCode,
        ''' Station.EnablerFeatures, Station.EnablerName); Nothing when no code is installed.
        ''' </summary>
        Public Function ReadStationEnablerCodeAsync(stationId As Integer, silentMode As Boolean, forceRead As Boolean, allowPrompts As Boolean) As Task(Of Stations.StationEnablerCodeInfo)
            ' Runs synchronously from the in-memory settings and returns a completed task.
            ' silentMode, forceRead and allowPrompts are unused. A missing or empty code gives
            ' Nothing.
            If String.IsNullOrEmpty(CStr(DatabaseSettings.Setting("Station.EnablerCode", stationId))) Then Return Task.FromResult(Of Stations.StationEnablerCodeInfo)(Nothing)
            ' The features are read as bit flags with a default of 0, so a missing value turns
            ' every feature below False.
            Dim features = CType(DatabaseSettings.ReadInteger(DatabaseSettings.SettingName("Station.EnablerFeatures", stationId), 0), EnablerCodeFeaturesFlags)
            Dim expiry As Date
            ' The expiry is parsed with the invariant culture and converted to UTC. A missing or
            ' unparsable value leaves ExpiryDateUtc as Nothing.
            Dim hasExpiry = Date.TryParse(CStr(DatabaseSettings.Setting("Station.EnablerExpiryUtc", stationId)), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, expiry)
            Return Task.FromResult(New Stations.StationEnablerCodeInfo With {
                .StationName = If(CStr(DatabaseSettings.Setting("Station.EnablerName", stationId)), ""),
                .SchedulePlus = features.HasFlag(EnablerCodeFeaturesFlags.SchedulePlus),
                .MyriadDatabaseModeMyriadAvailable = features.HasFlag(EnablerCodeFeaturesFlags.DatabaseModeMyriad),
                .MyriadDatabaseModeThirdPartyAvailable = features.HasFlag(EnablerCodeFeaturesFlags.DatabaseModeThirdParty),
                .PlayoutRemotePro = features.HasFlag(EnablerCodeFeaturesFlags.PlayoutRemotePro),
                .AnywherePro = features.HasFlag(EnablerCodeFeaturesFlags.AnywherePro),
                .AnywherePlus = features.HasFlag(EnablerCodeFeaturesFlags.AnywherePlus),
                .Ocp = features.HasFlag(EnablerCodeFeaturesFlags.Ocp),
                .ExpiryDateUtc = If(hasExpiry, expiry, CType(Nothing, Date?)),
                .SplitBreaks = features.HasFlag(EnablerCodeFeaturesFlags.SplitBreaks),
                .SplitGroups = features.HasFlag(EnablerCodeFeaturesFlags.SplitGroups)})
        End Function

        ''' <summary>
        ''' Fills a new database in: the song categories of station 0 from the chosen source (a
        ''' Music1 file or a NaturalMusic database), then marks the setup done.
        ''' </summary>
        Public Async Function RunInitialDatabaseSetupAsync(params As InitialDatabaseSetupParams) As Task(Of BooleanResult)
            Try
                Dim categories As New List(Of String)
                Select Case params.DefaultSongCategorySets
                    Case DefaultSongCategorySets.UseExistingSongCategories
                        ' Under UseExistingSongCategories the categories still come from the given
                        ' file, and only when a filename is given.
                        If Not String.IsNullOrEmpty(params.ImportCategoriesDatabaseFilename) Then
                            Dim music1 As New Music1Database(True) With {.OriginalDatabaseFile = params.ImportCategoriesDatabaseFilename}
                            Try
                                categories.AddRange((Await music1.ReadCategoriesAsync(Nothing)).Select(Function(c) c.Description))
                            Finally
                                ' Cleanup runs even when reading the categories throws.
                                music1.Cleanup()
                            End Try
                        End If
                    Case DefaultSongCategorySets.ImportFromNaturalMusic
                        categories.AddRange(Await NaturalMusicDatabase.ReadCategoriesAsync(params.ImportNaturalMusicConnectionString))
                End Select
                ' Categories are numbered from 1 in list order as Song categories of station 0.
                ' For example, ["Pop", "Rock"] gives Pop 1 and Rock 2. The first failed write
                ' stops the loop: categories already written stay, and the setup is not marked
                ' complete.
                For i = 0 To categories.Count - 1
                    If Not WriteStationAttribute(New StationAttribute(0, MediaItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Category, i + 1, categories(i)), True) Then
                        Return New BooleanResult(False, $"The category '{categories(i)}' could not be written.")
                    End If
                Next
                ' The flag is set in memory first, then all the settings are written. The result
                ' is the success of that write.
                DatabaseSettings.Setting("Database.InitialSetupComplete", 0) = 1
                Return New BooleanResult(Await WriteDatabaseSettingsAsync(DatabaseSettings))
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is Data.Common.DbException
                ' Only these exception types become a failed result; any other type reaches the
                ' caller.
                Return New BooleanResult(False, ex)
            End Try
        End Function

        ''' <summary>Adds the station's log export; the result is its id.</summary>
        Public Async Function WriteNewStationExportAsync(settings As IStationExportSettings) As Task(Of IntegerResult)
            Try
                Using connection = Await GetConnectionAsync()
                    ' The table is created on first use. SCOPE_IDENTITY returns the id this
                    ' batch's INSERT generated, not ids from other sessions, and the CAST to INT
                    ' lets CInt convert the scalar directly.
                    Using command As New SqlCommand("IF OBJECT_ID('StationExports') IS NULL CREATE TABLE StationExports (ExportId INT IDENTITY(1,1) PRIMARY KEY, ExportType INT NOT NULL, Description NVARCHAR(400) NOT NULL, LocationType INT NOT NULL, FirstFilePath NVARCHAR(1000) NOT NULL); " &
                                                    "INSERT INTO StationExports (ExportType, Description, LocationType, FirstFilePath) VALUES (@ExportType, @Description, @LocationType, @FirstFilePath); SELECT CAST(SCOPE_IDENTITY() AS INT)", connection)
                        command.Parameters.AddWithValue("@ExportType", CInt(settings.ExportType))
                        command.Parameters.AddWithValue("@Description", If(settings.Description, ""))
                        command.Parameters.AddWithValue("@LocationType", CInt(settings.LogFilesLocation.LocationType))
                        command.Parameters.AddWithValue("@FirstFilePath", If(settings.LogFilesLocation.FirstFilePath, ""))
                        Return New IntegerResult(CInt(Await command.ExecuteScalarAsync()))
                    End Using
                End Using
            Catch ex As SqlException
                ' A SqlException is returned inside the result rather than reported; exceptions of
                ' other types reach the caller.
                Return New IntegerResult(ex)
            End Try
        End Function
    End Class
End Namespace
