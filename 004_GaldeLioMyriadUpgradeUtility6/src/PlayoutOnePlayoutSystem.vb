' Copies an audio library from a SQL Server source database into the application's media database,
' as one source system built on the shared upgrade base class. PromptForDataSourceAsync connects
' to a server, lists the usable databases and returns a data-source object that holds the
' connection settings and the chosen database name. ImportAttributeNamesAsync reads the source
' categories into that object's CategoryMappings and creates any category attributes that are
' missing. ImportMediaItemsAsync reads those mappings, and warns when they are empty, so the
' category step goes first. It then imports each audio row in an ID range. Both import methods
' read the source schema version first and use a larger query for version 4 and later.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows

Public Class PlayoutOnePlayoutSystem
    Inherits SourcePlayoutSystemBase

    ''' <summary>
    ''' Data-source object passed between the three import steps. PromptForDataSourceAsync fills the
    ''' connection settings and database name. ImportAttributeNamesAsync fills CategoryMappings, and
    ''' ImportMediaItemsAsync reads it.
    ''' </summary>
    Public Class ImportDataSourceInfoPlayoutOne
        Inherits ImportDataSourceInfoBase

        Public SqlConnectionSettings As SqlConnectionSettings
        Public DatabaseName As String
        ''' <summary>
        ''' Keyed by the source Category.ID. Each value is the target category attribute that audio
        ''' rows in that category receive. It is cleared and rebuilt on every run of
        ''' ImportAttributeNamesAsync.
        ''' </summary>
        Public CategoryMappings As Dictionary(Of Integer, StationAttribute) = New Dictionary(Of Integer, StationAttribute)()

        ''' <summary>
        ''' Selects the ID scheme for the media import. When True, the source Audio.ID gives the
        ''' range filter and the UID becomes an external reference, and the target media ID is
        ''' looked up or allocated. When False, the UID cast to an integer is used directly as the
        ''' target media ID. Nothing in this class sets it.
        ''' </summary>
        Public ImportUsingDatabaseRanges As Boolean

        Public Sub New()

        End Sub

        Private _Caption As String

#Disable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
' <inheritdoc />
#Enable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
        ''' <summary>
        ''' The caption shown for this source is the selected database name, so it is Nothing until
        ''' a database has been chosen.
        ''' </summary>
        Public Overrides ReadOnly Property Caption As String
            Get
                Return DatabaseName
            End Get
        End Property
    End Class

#Disable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
' <inheritdoc />
#Enable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' Returns Nothing whenever the user cancels, the server cannot be reached, or no usable
    ''' database is found. Otherwise it returns a data-source object with the settings and one
    ''' database name. In silent mode no dialogs are shown: the default server and built-in login
    ''' are used, and the first database that passes the audio-table probe is picked.
    ''' </summary>
    Public Overrides Async Function PromptForDataSourceAsync(parentWindow As Windows.Window, silentMode As Boolean) As Task(Of ImportDataSourceInfoBase)

        Const debugLevel As DebugMode = DebugMode.High
        EnterMethod2(debugLevel, "", "PromptForDataSourceAsync")
        Dim settings = New SqlConnectionSettings() With
            {
            .ServerNameInstance = My.Application.DefaultP1SqlServer,
            .LoginName = "sa",
            .Password = "<sa-password>",
            .AuthenticationMode = SqlConnectionSettings.AuthenticationModeEnum.UserPassword
            }
        ' Short-circuit order matters: in silent mode the settings dialog is never shown, so the
        ' default settings are used as they are.
        If silentMode = False AndAlso SqlConnectionSettingsWindow.Show(parentWindow, settings) = False Then
            Return Nothing
        End If

        Dim dbNames As New List(Of String)
        Using waitCur As New WaitCursor()

            Try
                Using conn = New SqlConnection(settings.ConnectionString)
                    Await conn.OpenAsync()
                    ' In sys.databases, state 0 is ONLINE, and HAS_DBACCESS(name) = 1 keeps only
                    ' databases the current login can open. Offline or inaccessible databases
                    ' never reach the list.
                    Using cmd = New SqlCommand("SELECT [Name] from sys.databases WHERE  (state = 0) AND (HAS_DBACCESS(name) = 1);", conn)
                        Using rdr = Await cmd.ExecuteReaderAsync()
                            While Await rdr.ReadAsync()
                                Dim dbName = DatabaseMethods.SafeItem(rdr, "Name", "")
                                ' The SQL Server system and reporting databases are dropped by a
                                ' case-insensitive comparison, so "MSDB" is skipped as well as
                                ' "msdb".
                                Select Case dbName.ToLower
                                    Case "master", "model", "msdb", "tempdb", "reportserver", "reportservertempdb"
                                        ' ignore
                                        Continue While
                                End Select
                                ' Any database name that contains a '$' character is left out of
                                ' the candidate list.
                                If dbName.IndexOf("$"c) >= 0 Then
                                    ' ignore
                                    Continue While
                                End If
                                dbNames.Add(dbName)
                            End While
                            rdr.Close()

                        End Using

                    End Using
                    conn.Close()
                End Using
            Catch ex As SqlException
                ' Both catch blocks log the same message and return Nothing, so a failed
                ' connection looks like a cancel to the caller. The wait cursor is released when
                ' the Using block exits.
                ReportError($"opening a connection to the database server '{settings.ServerNameInstance}'", ex, False)
                ExitMethod("failed to open connection (sqlexception)")
                Return Nothing
            Catch ex As Exception
                ReportError($"opening a connection to the database server '{settings.ServerNameInstance}'", ex, False)
                ExitMethod("failed to open connection")
                Return Nothing
            End Try
        End Using

        ' Reached when the server answered but every database was filtered out above.
        If dbNames.Count <= 0 Then
            MessageBox.Show($"The database server does not have any accessible databases, you may need to check the Server Name or instance, and verify the Username and password are valid", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ExitMethod2(debugLevel, "NO databases")
            Return Nothing
        End If

        ' A ConcurrentBag is used because Parallel.ForEach adds names from several threads at
        ' once. The bag does not keep insertion order, which is why the interactive list is sorted
        ' later.
        Dim validDatabases As New Concurrent.ConcurrentBag(Of String)

        Using waitCur As New WaitCursor()
            Parallel.ForEach(
            dbNames,
            Sub(dbName)
                Try
                    ' In interactive mode every candidate is accepted without a probe, and the
                    ' user chooses in the dialog. Only silent mode checks each database for an
                    ' AUDIO table.
                    If silentMode = False Then
                        validDatabases.Add(dbName)
                        Return
                    End If
                    ' Each parallel worker opens its own connection, with the database name
                    ' appended as the Initial Catalog. Connections are not shared across threads.
                    Using conn = New SqlConnection(settings.ConnectionString & $"Initial Catalog={dbName};")
                        conn.Open()
                        Try
                            Using cmd = New SqlCommand($"SELECT Count(DID) From AUDIO", conn)
                                ' The scalar result is not used. The database counts as valid only
                                ' if the query completes. Any exception, including a missing AUDIO
                                ' table, is swallowed and the name is simply not added.
                                Dim obj = DatabaseMethods.ExecuteScalarRetry(cmd, 5, 250)
                            End Using
                            validDatabases.Add(dbName)
                        Catch
                        End Try
                    End Using
                Catch

                End Try
            End Sub)

        End Using


        ' In interactive mode this is reached only when dbNames was empty, which the earlier check
        ' already handles. In practice it fires when no database in silent mode has an AUDIO
        ' table.
        If validDatabases.Count <= 0 Then
            MessageBox.Show($"The database server does not have any accessible databases, you may need to check the Server Name or instance, and verify the Username and password are valid", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ExitMethod2(debugLevel, "NO databases")
            Return Nothing
        End If

        If silentMode Then

            ' FirstOrDefault on a ConcurrentBag returns whichever item the bag yields first, which
            ' is not necessarily the first in alphabetical order.
            Return New ImportDataSourceInfoPlayoutOne() With
            {
                .SqlConnectionSettings = settings,
                .DatabaseName = validDatabases.FirstOrDefault()
            }

        End If

        Dim dblist As New List(Of DatabaseDescription)
        ' Sorted by name so the selection dialog lists databases alphabetically, whatever order
        ' the parallel probe produced.
        For Each db In validDatabases.OrderBy(Function(d) d)
            dblist.Add(New DatabaseDescription() With {
            .Description = db,
            .DBName = db,
            .DBConnect = settings.ConnectionString,
            .DatabaseType = DatabaseDescription.DatabaseTypeEnum.Unspecified
            })
        Next
        ' The dialog preselects a fixed default database name, if it is in the list. Editing is
        ' turned off, so only listed names can be returned.
        Dim selectedDatabase = SelectDatabaseWindow.Show(parentWindow, dblist, $"Select PlayoutONE database to import from", New SelectDatabaseParams() With {
            .AllowEditing = False,
            .SelectedDatabase = $"playoutone_standard"
            })

        ' An empty or whitespace result means the user closed the dialog without choosing, and is
        ' treated as a cancel.
        If String.IsNullOrWhiteSpace(selectedDatabase) Then
            ExitMethod2(debugLevel, "no database selected by user")
            Return Nothing
        End If

        Return New ImportDataSourceInfoPlayoutOne() With
            {
                .SqlConnectionSettings = settings,
                .DatabaseName = selectedDatabase
            }

    End Function

#Disable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
' <inheritdoc />
#Enable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' Builds CategoryMappings from the source Category table. Each source category is matched to
    ''' an existing target category attribute, or a new attribute is written. Returns False for a
    ''' wrong data-source type, a failed attribute write or any exception. Returns True on success,
    ''' and also for pre-version-4 sources, which are left with no mappings.
    ''' </summary>
    Public Overrides Async Function ImportAttributeNamesAsync(parentWindow As Windows.Window, sourceBase As ImportDataSourceInfoBase) As Task(Of Boolean)

        Const debugLevel As DebugMode = DebugMode.High
        EnterMethod2(debugLevel, "", "ImportAttributeNamesAsync")

        Metrics.TrackEvent("ImportAttributeNames")

        If TypeOf sourceBase IsNot ImportDataSourceInfoPlayoutOne Then
            ExitMethod2(debugLevel, "Invalid DataSource Object")
            Return False
        End If

        Dim info = DirectCast(sourceBase, ImportDataSourceInfoPlayoutOne)
        ' Cleared first so a repeated run starts from nothing. Mappings from an earlier database
        ' cannot leak into this one.
        info.CategoryMappings.Clear()

        Using waitCur As New WaitCursor()
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Reading existing Station Attributes")
            info.Progress?.AddAction($"Importing Category Names")
            ' Loads the target's existing category attributes once. This list is searched for name
            ' matches and for the highest attribute number, and new attributes are appended to it
            ' as the loop runs.
            Dim attributes As List(Of StationAttribute) = Await My.Application.MyriadDatabase.ReadStationAttributesAsync(0, -1, AttributeTypeInfo.AttributesTypeEnum.audiocategories, False)
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Importing PlayoutONE Categories")

            Try

                Using dbConnection = Await info.SqlConnectionSettings.GetDatabaseConnectionAsync(info.DatabaseName, False)


                    Dim P1version = ReadP1Version(dbConnection)
                    Dim sql As String
                    ' Only version 4 and later sources get the category query. Older ones end
                    ' early and still return True, so the media import runs with empty mappings.
                    If P1version.Major >= 4 Then
                        ' The outer join to Imports can give several rows per category, one for
                        ' each import definition. A category with no import row gives one row with
                        ' null Type columns.
                        sql = "SELECT        Category.ID, Category.Category, Category.M1Type as CategoryM1Type,  Category.Code, Imports.[Import Name],  
Imports.[Type] as ImportsType,
                         [Type].[Type] AS TypeType, [Type].M1Type AS TypeM1Type 
FROM            Category 
LEFT OUTER JOIN Imports ON Imports.Category = Category.ID
LEFT OUTER JOIN [Type] ON [Type].ID = Imports.Type 
                         
ORDER BY Category.[Order]"
                    Else
                        ' The progress action is marked complete but Neutral, not Success, to show
                        ' the step was skipped rather than carried out.
                        If info.Progress IsNot Nothing Then
                            info.Progress.CurrentActionProgress = 100
                            info.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Neutral
                        End If
                        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Could not import PlayoutONE Categories from older P1 systems")
                        Return True
                    End If

                    Using cmd = New SqlCommand(sql, dbConnection)
                        Using rdr = Await cmd.ExecuteReaderAsync()

                            Do While Await rdr.ReadAsync()
                                Dim categoryID = DatabaseMethods.SafeItem(rdr, "Id", 0)
                                Dim categoryName = DatabaseMethods.SafeItem(rdr, "Category", "")
                                Dim itemType As MediaItemTypes = MediaItemTypes.Music ' default id SONG

                                ' A null Type M1Type reads as -1. That happens when no import or
                                ' type row is joined. In that case the category's own M1Type
                                ' decides the item type.
                                Dim typeM1Type = DatabaseMethods.SafeItem(rdr, "TypeM1Type", -1)
                                Select Case typeM1Type
                                    Case 0 ' TRACKS
                                        itemType = MediaItemTypes.Sweeper
                                    Case 1 ' JINGLES
                                        itemType = MediaItemTypes.Jingle
                                    Case 2 ' SONGS
                                        itemType = MediaItemTypes.Song
                                    Case Else
                                        ' use M1TYPE of Category if defined
                                        Dim categoryM1Type = DatabaseMethods.SafeItem(rdr, "CategoryM1Type", 0)

                                        Select Case categoryM1Type
                                            Case 0 ' SWEEPERS
                                                itemType = MediaItemTypes.Sweeper
                                            Case 1 ' JINGLES
                                                itemType = MediaItemTypes.Jingle
                                            Case 2 ' SONGS
                                                itemType = MediaItemTypes.Song
                                            Case Else
                                                ' Any other category M1Type value leaves the
                                                ' category unmapped. Its audio items later get no
                                                ' category attribute.
                                                Continue Do                                         ' give up
                                        End Select
                                End Select

                                ' Because of the Imports join, the same category ID can come back
                                ' several times. The first row that produces a mapping wins, and
                                ' later rows for that ID are skipped, even if their item type
                                ' differs.
                                If info.CategoryMappings.ContainsKey(categoryID) Then
                                    Continue Do
                                End If
                                ' A match needs the same item type and the category attribute
                                ' type. The name can match ignoring case, or match exactly once
                                ' spaces are turned into hyphens. For example, source "Top 40"
                                ' matches an existing "top 40" or "Top-40", but not "top-40".
                                Dim categoryAttribute = attributes.Where(Function(a) a.ItemType = itemType AndAlso a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.audiocategories AndAlso (a.Description.Equals(categoryName, StringComparison.InvariantCultureIgnoreCase) OrElse a.Description.Equals(categoryName.Replace(" ", "-")))).FirstOrDefault
                                If Not categoryAttribute Is Nothing Then
                                    If Not info.CategoryMappings.ContainsKey(categoryID) Then
                                        info.CategoryMappings.Add(categoryID, categoryAttribute)
                                    End If
                                Else
                                    ' The new attribute takes the next number after the highest
                                    ' existing one for this item type. Existing numbers 1, 2 and 5
                                    ' give 6. With no attributes of that type, FirstOrDefault
                                    ' yields 0, so the first one gets 1.
                                    Dim maxValue = attributes.Where(Function(a) a.ItemType = itemType).OrderByDescending(Function(a) a.AttributeNumber).Select(Function(a) a.AttributeNumber).FirstOrDefault()
                                    Dim newAttribute = New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.audiocategories, maxValue + 1, categoryName)
                                    ' A failed write stops the whole method with False. Mappings
                                    ' made so far stay in CategoryMappings.
                                    If Not My.Application.MyriadDatabase.WriteStationAttribute(newAttribute, False) Then
                                        ExitMethod2(debugLevel, "Failed to write new attribute")
                                        Return False
                                    End If
                                    ' Adding the new attribute to the local list keeps numbering
                                    ' going up within one run. If 6 was just written, the next
                                    ' unmatched category of the same type gets 7. Later rows with
                                    ' the same name can also match it instead of creating a
                                    ' duplicate.
                                    attributes.Add(newAttribute)
                                    info.CategoryMappings.Add(categoryID, newAttribute)
                                End If

                            Loop
                        End Using

                    End Using
                End Using
                If info.Progress IsNot Nothing Then
                    info.Progress.CurrentActionProgress = 100
                    info.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                End If
                ' The logged count is the number of distinct source category IDs mapped, not the
                ' number of rows read.
                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Imported and mapped {info.CategoryMappings.Count} PlayoutONE Categories")

            Catch ex As Exception
                ' The cursor override is turned off before the error is reported, so the report is
                ' not shown under the wait cursor.
                waitCur.DisableCursorOverride = True
                ReportError($"reading the categories from the PlayoutONE database", ex, False)
                ExitMethod2(debugLevel, "")
                Return False
            End Try
        End Using


        Return True

    End Function

#Disable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
' <inheritdoc />
#Enable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' Imports each source audio row whose media ID falls within params.StartMediaID to
    ''' params.EndMediaID. Returns the number of files imported successfully. It returns -1 for
    ''' missing parameters, a wrong data-source type, a declined warning about empty mappings, or
    ''' any exception. A user cancel in the file-location prompts stops the loop but still returns
    ''' the count so far.
    ''' </summary>
    Public Overrides Async Function ImportMediaItemsAsync(parentWindow As Windows.Window, sourceBase As ImportDataSourceInfoBase, params As ImportMediaParams, silentMode As Boolean) As Task(Of Integer)

        Const debugLevel As DebugMode = DebugMode.High
        EnterMethod2(debugLevel, "", "ImportMediaItemsAsync")
        If params Is Nothing Then
            MessageBox.Show($"No import Parameters were supplied to the Import Media system", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ExitMethod2(debugLevel, "No params supplied")
            Return -1
        End If

        If TypeOf sourceBase IsNot ImportDataSourceInfoPlayoutOne Then
            ExitMethod2(debugLevel, "Invalid DataSource Object")
            Return -1
        End If

        Dim info = DirectCast(sourceBase, ImportDataSourceInfoPlayoutOne)

        ' Empty mappings mean no category attributes can be applied. Interactive runs must
        ' confirm, with No as the default button. Silent runs carry on without asking.
        If silentMode = False AndAlso info.CategoryMappings.Count = 0 Then
            If MessageBox.Show($"The Upgrade Utility could not find any Category Mappings to map PlayoutONE Audio items to Myriad Media Item Categories - this can happen if PlayoutONE does have any categories defined.

This means that audio items will still be imported, but they will be left in the 'HELD' category and you will need to manually assign a category to each item (or use the mass change feature).

Do you want to continue?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                ExitMethod2(debugLevel, "No category mappings")
                Return -1
            End If
        End If

        info.Progress?.AddAction($"Importing Audio")

        Using waitCur As New WaitCursor()


            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Reading existing Station Attributes")
            Dim stationAttributes As List(Of StationAttribute) = Await My.Application.MyriadDatabase.ReadStationAttributesAsync(0, -1, AttributeTypeInfo.AttributesTypeEnum.audiocategories, False)

            Try

                Dim successCount As Integer
                Using dbConnection = Await info.SqlConnectionSettings.GetDatabaseConnectionAsync(info.DatabaseName, False)

                    Dim P1version = ReadP1Version(dbConnection)

                    Dim sql = "SELECT "
                    ' The chosen scheme decides which column is aliased as MediaId. In range mode
                    ' it is the numeric Audio.ID and the UID becomes the external reference.
                    ' Otherwise it is the UID, and the external reference is an empty string.
                    If info.ImportUsingDatabaseRanges Then
                        sql &= " Audio.ID as MediaId, Audio.UID AS ExternalReference"
                    Else
                        sql &= " Audio.ID, Audio.UID AS MediaId, ExternalReference =''"
                    End If

                    sql &= ", Audio.Title as ItemTitle, Audio.Artist as ArtistName, Audio.[Filename],
			Audio.[Type] AS ItemType, [Type].[Type] AS ItemTypeName, [Type].[M1Type] AS M1Type,
			Audio.Category, Category.Category AS CategoryName,
			Audio.[Alt Category] AS AlternateCategory,AltCategory.Category AS AlternateCategoryName, 
            Audio.Album AS AlbumTitle,
            Audio.TrimIn as MediaStartMs, Audio.Intro as IntroEndMs, Audio.HookIn as HookStartMs, Audio.HookOut as HookEndMs, Audio.Extro as ExtroMs, Audio.EarlyNext as EarlyExtroMs, Audio.TrimOut as MediaEndMs, Audio.[Length] as TotalLengthMs,
			Audio.AudioYear AS FirstReleaseYear, Audio.AutoDJ, 
			Audio.Fade as Fades, Audio.Oversweep, Audio.OriginalFilename, Audio.Notes,
			Audio.DID, Audio.Normalised, 
			Audio.DayPartEnable,Audio.DayPart, 
			Audio.DayPart1, Audio.DayPart2, Audio.DayPart3, Audio.DayPart4, Audio.DayPart5, Audio.DayPart6, Audio.DayPart7, 
            Audio.DateTimeStart as StartDateUtc, Audio.DateTimeStartEnable as UseStartDateUtc, Audio.DateTimeEnd as EndDateUtc, Audio.DateTimeEndEnable as UseEndDateUtc, 
            Audio.Imported as DateCreatedUtc, Audio.LastEdited as LastModifiedDateUtc,
			Audio.ISRC"

                    ' These extra columns only exist in the version 4 query. Reading them further
                    ' down is guarded by the same version test, so the two checks must stay the
                    ' same.
                    If P1version.Major >= 4 Then
                        sql &= ",[Composer],[Arranger],[Publisher],[Label] as RecordLabel,[Catalog Number] as RecordingNumber,[Music Title] as CopyrightTitle"
                    End If

                    sql &= " FROM        Audio 
LEFT OUTER JOIN [Type] ON Audio.Type = [Type].ID 
LEFT OUTER JOIN Category ON Audio.Category = Category.ID
LEFT OUTER JOIN Category AS AltCategory ON Audio.[Alt Category] = AltCategory.ID"

                    If info.ImportUsingDatabaseRanges Then
                        sql &= " WHERE Audio.ID >=@StartMediaId AND Audio.ID <=@EndMediaId ORDER BY Audio.ID "
                    Else
                        ' TRY_CAST returns NULL for a UID that is not an integer. The comparison
                        ' is then not true, so those rows are left out rather than causing a
                        ' conversion error.
                        sql &= " WHERE TRY_CAST(Audio.UID as int)>=@StartMediaId AND TRY_CAST(Audio.UID as int)<=@EndMediaId ORDER BY TRY_CAST(Audio.UID as int)"
                    End If

                    Dim lastPercent = 0
                    ' Stays Nothing until the user picks a folder for missing audio. From then on
                    ' every filename keeps only its file name and is looked up in that folder.
                    Dim mediaFolder As String = Nothing


                    Using cmd = New SqlCommand(sql, dbConnection)

                        ' The same start and end values are reused for the progress calculation in
                        ' the loop.
                        cmd.Parameters.AddWithValue("@StartMediaId", params.StartMediaID)
                        cmd.Parameters.AddWithValue("@EndMediaId", params.EndMediaID)

                        Using rdr = Await cmd.ExecuteReaderAsync()
                            Dim mediaID As Integer

                            Do While Await rdr.ReadAsync()
                                mediaID = DatabaseMethods.SafeItem(rdr, "MediaId", 0)
                                If info.Progress IsNot Nothing Then
                                    ' Progress is the row's position within the requested ID
                                    ' range. For example, range 1 to 100 and media ID 50 give 100
                                    ' * (49 / 100) = 49%. The progress item is updated only when
                                    ' the rounded value changes.
                                    Dim percent = 100 * ((mediaID - params.StartMediaID) / (params.EndMediaID - params.StartMediaID + 1))
                                    If Math.Round(percent) <> lastPercent Then
                                        lastPercent = percent
                                        info.Progress.CurrentActionProgress = lastPercent
                                    End If
                                End If
                                ' A new parameter object is made for each row, so no overrides
                                ' carry over from one row to the next.
                                Dim fileImportParams As New MyriadMedia.ImportMediaFileParams(MyriadMedia.ImportMediaFileParams.ImportFlags.None)

                                Dim filename = DatabaseMethods.SafeItem(rdr, "Filename", "")
                                ' Rows without a filename are skipped. They are neither logged nor
                                ' counted.
                                If String.IsNullOrWhiteSpace(filename) Then
                                    Continue Do
                                End If

                                ' In Visual Basic a Nothing string compares equal to "", so this
                                ' test is true only after a folder has been chosen.
                                If mediaFolder > "" Then
                                    ' combine root with filepath
                                    filename = Path.Combine(mediaFolder, Path.GetFileName(filename))
                                End If

                                If CheckFileExists(filename) = False Then
                                    Dim dbgMsg = $"cannot find file '{filename}'"
                                    Append(dbgMsg, debugLevel, DebugIndent.None)
                                    ' Once a folder has been chosen, any later missing file is
                                    ' skipped without asking again.
                                    If Not String.IsNullOrWhiteSpace(mediaFolder) Then
                                        Continue Do
                                    End If
                                    ' Yes (the default) opens a folder browser. Cancel stops the
                                    ' whole import loop. No makes no change to the path, and the
                                    ' row carries on to the import below.
                                    Dim locateResult = MessageBox.Show($"The file '{filename}' could not be found, do you want to check a different folder?", GetApplicationTitle(), MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes)
                                    Select Case locateResult
                                        Case MessageBoxResult.No
                                        Case MessageBoxResult.Cancel
                                            dbgMsg = "user cancelled audio path change question"
                                            Append(dbgMsg, debugLevel, DebugIndent.None)
                                            Exit Do
                                        Case Else
                                            Dim folderResult = BrowseForFolder.ShowDialog(parentWindow, $"Where are the audio files located?", Path.GetDirectoryName(filename))
                                            If String.IsNullOrWhiteSpace(folderResult) Then
                                                dbgMsg = "user cancelled audio path browser"
                                                Append(dbgMsg, debugLevel, DebugIndent.None)
                                                Exit Do
                                            End If
                                            mediaFolder = folderResult
                                            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Changed audio search folder to : '{mediaFolder}'")
                                            Dim lookFilename = Path.Combine(folderResult, Path.GetFileName(filename))
                                            ' The file is also missing from the chosen folder.
                                            ' Cancel stops the loop, and any other answer skips
                                            ' only this row. The chosen folder stays set either
                                            ' way, so later missing files are skipped without a
                                            ' prompt.
                                            If CheckFileExists(lookFilename) = False Then
                                                Select Case MessageBox.Show($"The audio file '{Path.GetFileName(filename)}' could not be found in the specified folder'{folderResult}'.

Do you want the Upgrade tool to continue importing files it can find in that folder and skip any audio items where the file cannot be found?", GetApplicationTitle(), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                                                    Case MessageBoxResult.Yes
                                                        ' just skip it
                                                    Case MessageBoxResult.No
                                                        ' just skip it
                                                    Case MessageBoxResult.Cancel
                                                        dbgMsg = "user cancelled skipping missing files"
                                                        Append(dbgMsg, debugLevel, DebugIndent.None)
                                                        Exit Do
                                                    Case Else
                                                        ' just skip it
                                                End Select
                                                ' just skip it
                                                Continue Do
                                            End If
                                            filename = lookFilename
                                    End Select
                                End If

                                With fileImportParams

                                    With .Settings
                                        Dim totalLength = DatabaseMethods.SafeItem(rdr, "TotalLengthMs", 0)
                                        Dim originalMediaStart = DatabaseMethods.SafeItem(rdr, "MediaStartMs", -1)
                                        Dim originalMediaEnd = DatabaseMethods.SafeItem(rdr, "MediaEndMs", totalLength)
                                        ' A null start reads as -1 and a null end as the length, so the trim is forced when
                                        ' there is a start trim or when the end trim falls short
                                        ' of the length. For example, TrimIn 0, TrimOut 180000 and
                                        ' Length 185000 gives 0–180000 ms.
                                        If originalMediaStart >= 0 OrElse originalMediaEnd < totalLength Then
                                            .ForceMediaLength = New MediaTiming(TimeSpan.FromMilliseconds(Math.Max(0, originalMediaStart)), TimeSpan.FromMilliseconds(originalMediaEnd))
                                        End If

                                        .ForceItemTitle = DatabaseMethods.SafeItem(rdr, "ItemTitle", "")
                                        .ForceFirstArtistName = DatabaseMethods.SafeItem(rdr, "ArtistName", "")
                                        .ForceAlbumTitle = DatabaseMethods.SafeItem(rdr, "AlbumTitle", "")
                                        ' A missing year defaults to 0.
                                        .ForceFirstReleaseYear = DatabaseMethods.SafeItem(rdr, "FirstReleaseYear", 0)
                                        ' In non-range mode this is always the empty string
                                        ' selected in the query, so no external reference is
                                        ' forced.
                                        Dim externalReference = DatabaseMethods.SafeItem(rdr, "ExternalReference", CStr(Nothing))
                                        If Not String.IsNullOrWhiteSpace(externalReference) Then
                                            .ForceExternalReference = externalReference
                                        End If

                                        ' set the default End Intro Time if we have one
                                        Dim originalIntroEnd = DatabaseMethods.SafeItem(rdr, "IntroEndMs", -1)
                                        ' An intro end is forced only when it is positive. Null
                                        ' reads as -1 and zero is treated as not set, and the same
                                        ' rule applies to the extro below.
                                        If originalIntroEnd > 0 Then
                                            .ForceIntroEnd = TimeSpan.FromMilliseconds(originalIntroEnd)
                                        End If
                                        Dim originalExtroStart = DatabaseMethods.SafeItem(rdr, "ExtroMs", -1)
                                        If originalExtroStart > 0 Then
                                            .ForceExtro = TimeSpan.FromMilliseconds(originalExtroStart)
                                        End If

                                        ' set the Hook start and end if we have one (must be within Original Track
                                        Dim originalHookStart = DatabaseMethods.SafeItem(rdr, "HookStartMs", -1)
                                        If originalHookStart > 0 Then
                                            Dim originalHookEnd = DatabaseMethods.SafeItem(rdr, "hookEndMs", -1)
                                            ' The hook is kept only when it lies after the intro
                                            ' end and ends before extro start minus 1. With intro
                                            ' 15000, extro 170000 and hook 60000–75000, both are
                                            ' forced. With no extro, extro reads as -1, the end
                                            ' limit becomes -2, and the hook is always dropped.
                                            If originalHookStart > 0 And originalHookEnd > 0 AndAlso originalHookStart > originalIntroEnd AndAlso originalHookEnd < originalExtroStart - 1 Then
                                                .ForceHookStart = TimeSpan.FromMilliseconds(originalHookStart)
                                                .ForceHookEnd = TimeSpan.FromMilliseconds(originalHookEnd)
                                            End If
                                        End If

                                        Dim categoryID = DatabaseMethods.SafeItem(rdr, "Category", 0)
                                        Dim attribute As StationAttribute = Nothing
                                        ' An unmapped or null category leaves the attribute as
                                        ' Nothing, so no category attribute is added below.
                                        info.CategoryMappings.TryGetValue(categoryID, attribute)

                                        ' A null M1Type defaults to 0, so an audio row with no
                                        ' joined type is imported as a Sweeper. Among type-0
                                        ' items, only those whose type name is SWEEPER or SWEEPERS
                                        ' also get the sweeper flag.
                                        Dim M1Type = DatabaseMethods.SafeItem(rdr, "M1Type", 0)
                                        Select Case M1Type
                                            Case 0
                                                .ForceItemType = MediaItemTypes.Sweeper
                                                Dim item_typeName = DatabaseMethods.SafeItem(rdr, "ItemTypeName", "").ToUpper
                                                Select Case item_typeName
                                                    Case "SWEEPER", "SWEEPERS"
                                                        .ForceItemType = MediaItemTypes.Sweeper
                                                        .ForceIsSweeper = True
                                                End Select
                                            Case 1
                                                .ForceItemType = MediaItemTypes.Jingle
                                            Case 2
                                                .ForceItemType = MediaItemTypes.Song
                                        End Select

                                        ' Jingles, sweepers and songs get the mapped category
                                        ' attribute. Every other item type, including one left
                                        ' unset by the M1Type switch, is forced to Music with no
                                        ' category attribute.
                                        Select Case .ForceItemType
                                            Case MediaItemTypes.Jingle
                                                ' add the probable Category attribute
                                                If attribute IsNot Nothing Then
                                                    .AddForceAttribute(attribute)
                                                End If
                                                ' set the Scheduling inhibited value, only pay attention if it is set in the track (it should be)
                                                Dim autoDj = DatabaseMethods.SafeItem(rdr, "AutoDj", -9999)
                                                If autoDj = -9999 Then Exit Select
                                                .ForceSchedulingInhibited = (autoDj = 0)

                                            Case MediaItemTypes.Sweeper
                                                ' add the probable Category attribute
                                                If attribute IsNot Nothing Then
                                                    .AddForceAttribute(attribute)
                                                End If
                                                ' set the Scheduling inhibited value, only pay attention if it is set in the track (it should be)
                                                Dim autoDj = DatabaseMethods.SafeItem(rdr, "AutoDj", -9999)
                                                If autoDj = -9999 Then Exit Select
                                                .ForceSchedulingInhibited = (autoDj = 0)

                                            Case MediaItemTypes.Song
                                                ' add a Genre attribute
                                                If attribute IsNot Nothing Then
                                                    .AddForceAttribute(attribute)
                                                End If

                                            Case Else
                                                ' treat as a SONG
                                                .ForceItemType = MediaItemTypes.Music

                                        End Select
                                        ' The ISRC is selected in every query version but is
                                        ' applied only here, for version 4 and later sources.
                                        If P1version.Major >= 4 Then
                                            .ForceISRC = DatabaseMethods.SafeItem(rdr, "ISRC", "")
                                            .ForceComposer = DatabaseMethods.SafeItem(rdr, "Composer", "")
                                            .ForcePublisher = DatabaseMethods.SafeItem(rdr, "Publisher", "")
                                            .ForceRecordLabel = DatabaseMethods.SafeItem(rdr, "RecordLabel", "")
                                            .ForceRecordingNumber = DatabaseMethods.SafeItem(rdr, "RecordingNumber", "")
                                            .ForceCopyrightTitle = DatabaseMethods.SafeItem(rdr, "CopyrightTitle", "")
                                        End If
                                    End With
                                End With
                                Dim mediaDb = My.Application.MyriadDatabase.Media
                                ' In range mode the target ID is resolved here. A match on the
                                ' external reference (the source UID) is reused first. Otherwise
                                ' the first free ID for this item type and sweeper flag is used. A
                                ' negative result skips the row.
                                If info.ImportUsingDatabaseRanges Then

                                    ' check to see if there is an existing entry for this DJID
                                    Dim externalRef = fileImportParams.Settings.ForceExternalReference
                                    Dim djML As Integer = 0
                                    If externalRef > "" Then
                                        djML = Await mediaDb.FindMediaIdByExternalReferenceAsync(externalRef, False)
                                    End If
                                    If djML <= 0 Then
                                        ' try for the next available
                                        djML = mediaDb.FindFirstAvailableIdByItemType(fileImportParams.Settings.ForceItemType, If(fileImportParams.Settings.ForceIsSweeper.HasValue, fileImportParams.Settings.ForceIsSweeper.Value, False), False, False)
                                    End If

                                    If djML < 0 Then
                                        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Couldn't resolve a Media ID to import: '{fileImportParams.Settings.ForceItemTitle}' into")
                                        Continue Do
                                    End If
                                    mediaID = djML
                                End If

                                ' An existing item with audio length is replaced unless it is
                                ' newer. When the stored last-modified time, in UTC, is later than
                                ' the source LastEdited, the row is skipped. A null source date
                                ' reads as DateTime.MaxValue, so the existing item is then always
                                ' replaced.
                                Dim item = mediaDb.ReadItem(mediaID, False)

                                If item IsNot Nothing AndAlso item.HasLength Then

                                    If item.LastModifiedDateTime IsNot Nothing AndAlso item.LastModifiedDateTime.Value.ToUniversalTime > DatabaseMethods.SafeItem(rdr, "LastModifiedDateUtc", DateTime.MaxValue) Then
                                        ' we don't need to remove the current version 
                                        Continue Do
                                    End If
                                    ' A failed delete is ignored, and the import below still tries
                                    ' to write into the same media ID.
                                    If Not Await mediaDb.DeleteItemAsync(mediaID, Nothing, False) Then
                                        ' hope for the best ....
                                    End If
                                End If
                                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Importing: '{fileImportParams.Settings.ForceItemTitle}' into {mediaID}")

                                ' Failed imports are only logged and left out of the count. The
                                ' loop moves on to the next row.
                                Dim result = Await mediaDb.ImportMediaFileAsync(mediaID, filename, fileImportParams, True)
                                If Not result.Success Then
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Import FAILED: '{fileImportParams.Settings.ForceItemTitle}' into {mediaID} - Reason: {result.FailureReason}")
                                Else
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Imported '{fileImportParams.Settings.ForceItemTitle}' into {mediaID}")
                                    successCount += 1
                                End If
                            Loop

                        End Using

                    End Using
                End Using
                If info.Progress IsNot Nothing Then
                    info.Progress.CurrentActionProgress = 100
                    info.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                End If

                Metrics.TrackEvent("ImportMediaItems",
                        Metrics.GetPropertiesFromPairsArray("importedCount",
                        successCount), Nothing)

                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.PlayoutONEImport, "PlayoutONEImport", $"Imported {successCount} PlayoutONE audio items")
                ' The count covers only successful file imports. Skipped and failed rows are not
                ' included.
                Return successCount

            Catch ex As Exception
                ' Any exception, including one raised part way through the loop, gives -1 even if
                ' some items were already imported.
                waitCur.DisableCursorOverride = True
                ReportError($"reading the audio  from the PlayoutONE database", ex, False)
                ExitMethod2(debugLevel, "")
                Return -1
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns the version stored under the P1Version settings key, or 3.0 when the value is
    ''' missing, empty or cannot be parsed, or when the query fails. The query runs synchronously on
    ''' the caller's connection, so that connection must already be open.
    ''' </summary>
    Private Function ReadP1Version(conn As SqlConnection) As Version
        Dim myVersion = New Version(3, 0)
        Try
            Using cmd = New SqlCommand("SELECT [KeyValue] FROM Settings WHERE [Key]='P1Version'", conn)
                Dim obj = cmd.ExecuteScalar()

                ' A Nothing result, from no matching row, compares equal to "" and keeps the 3.0
                ' default. A value such as "4.1" parses to version 4.1, which turns on the
                ' version-4 queries.
                If obj > "" Then
                    myVersion = Version.Parse(obj)
                End If

            End Using

        Catch ex As Exception
            ' just asume it a P1 v3 system 
            myVersion = New Version(3, 0)
        End Try
        Return myVersion

    End Function

End Class
