' Copies a FortyTwoNet SQL Server database into the target MyriadDatabase in stages.
' PromptForDataSourceAsync picks a server and database and returns an
' ImportDataSourceInfoFortyTwoNet. That object carries the connection settings, the category map
' and the range options into every later call. ImportAttributeNamesAsync has to run before
' ImportMediaItemsAsync, because song imports attach categories from the map it fills.
' ImportMediaItemsAsync then runs songs, jingles and commercials in turn: each reads one source
' table, finds or asks the user for the audio files, picks a target media ID and passes a copy of
' the audio with forced metadata to the media importer.
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.Multimedia6

''' <summary>
''' Source playout system for FortyTwoNet. The state of an import run is held in the
''' ImportDataSourceInfoFortyTwoNet passed between the overrides, not in fields of this class.
''' </summary>
Public Class FortyTwoNetPlayoutSystem
    Inherits SourcePlayoutSystemBase

    ''' <summary>
    ''' Describes one chosen source database plus the options and category map that the import
    ''' stages read. PromptForDataSourceAsync creates the instance, and each later stage receives it
    ''' as its sourceBase argument.
    ''' </summary>
    Public Class ImportDataSourceInfoFortyTwoNet
        Inherits ImportDataSourceInfoBase
        ''' <summary>
        ''' Server and login settings. Each import stage opens its own connection from these, with
        ''' DatabaseName as the catalog.
        ''' </summary>
        Public SqlConnectionSettings As SqlConnectionSettings
        ''' <summary>
        ''' Name of the source database on that server. It is either picked by the user or, in
        ''' silent mode, the first database found to hold a readable AUDIO table.
        ''' </summary>
        Public DatabaseName As String
        ''' <summary>
        ''' Display text for this source, which is simply the database name.
        ''' </summary>
        Public Overrides ReadOnly Property Caption As String
            Get
                Return DatabaseName
            End Get
        End Property
        ''' <summary>
        ''' Maps a source song category ID to the target category attribute that stands for it.
        ''' ImportAttributeNamesAsync replaces this with a new dictionary and fills it.
        ''' ImportSongsAsync looks up each song's primary category here, and a song whose category
        ''' has no entry is imported without a category attribute.
        ''' </summary>
        Public CategoryMappings As Dictionary(Of Integer, StationAttribute) = New Dictionary(Of Integer, StationAttribute)

        ''' <summary>
        ''' When True, songs and jingles go into the target media ID equal to their numeric ExtID,
        ''' and the range filter compares ExtID. When False, the ID is found by external reference
        ''' or taken as the first free ID for the item type. Commercials always use that lookup.
        ''' </summary>
        Public ImportUsingExtIdAsMediaId As Boolean
        ''' <summary>
        ''' When True, each source query gets a WHERE clause bounded by params.StartMediaID and
        ''' params.EndMediaID, inclusive at both ends. When False, every row of the table is read.
        ''' </summary>
        Public ImportUsingDatabaseRanges As Boolean
    End Class


    ''' <summary>
    ''' Returns the database to import from, or Nothing on cancel, on a connection failure or when
    ''' no usable database is found. In interactive mode it asks for server settings and then shows
    ''' a picker of every listed database. In silent mode neither dialog appears: the default server
    ''' is used and each database is probed for an AUDIO table instead.
    ''' </summary>
    Public Overrides Async Function PromptForDataSourceAsync(parentWindow As Window, silentMode As Boolean) As Task(Of ImportDataSourceInfoBase)
        ___BRDebug.EnterMethod2(DebugMode.Warning, "")
        ' Starts from the application's default server. The settings window may change it; silent
        ' mode keeps it as it is.
        Dim ssSqlSettings = New SqlConnectionSettings() With {
                        .ServerNameInstance = My.Application.DefaultSqlServer
                    }
        ' A False result from the settings window means the user cancelled. In silent mode the
        ' window is never shown.
        If silentMode = False AndAlso SqlConnectionSettingsWindow.Show(parentWindow, ssSqlSettings) = False Then
            'user cancelled
            Return Nothing
        End If
        Dim dbList As New List(Of String)
        ' The wait cursor covers only the listing query; it is released before any message box
        ' appears below.
        Using w As New WaitCursor
            Try
                Using connect As New SqlClient.SqlConnection(ssSqlSettings.ConnectionString)
                    ' Failures to open the connection fall into the two Catch blocks below, which
                    ' end the prompt with Nothing.
                    Await connect.OpenAsync
                    ' State 0 in sys.databases limits the list to online databases.
                    ' HAS_DBACCESS(name) = 1 keeps only those the current login can open.
                    Using cmd As New SqlClient.SqlCommand("SELECT [Name] from sys.databases WHERE  (state = 0) AND (HAS_DBACCESS(name) = 1);", connect)
                        Using dr As SqlClient.SqlDataReader = Await cmd.ExecuteReaderAsync

                            Do While Await dr.ReadAsync
                                Dim dbName As String = DatabaseMethods.SafeItem(dr, "Name", "")
                                Dim tmp As String = dbName.ToLower
                                ' System and report server databases are dropped by a lower-cased
                                ' name compare, as is any name containing a dollar sign. Example:
                                ' "Master" becomes "master" and is skipped, while "d42Database" is
                                ' kept.
                                If tmp = "master" OrElse tmp = "model" OrElse tmp = "msdb" OrElse tmp = "tempdb" _
                        OrElse tmp = "reportserver" OrElse tmp = "reportservertempdb" _
                        OrElse dbName.IndexOf("$"c) >= 0 Then
                                    Continue Do
                                End If
                                ' dbList holds every remaining name in server order; nothing has
                                ' yet been checked for source tables.
                                dbList.Add(dbName)
                            Loop
                            dr.Close()
                        End Using
                    End Using
                    connect.Close()
                End Using
            Catch connectException As SqlClient.SqlException
                ' Both catch branches report through ReportError with the server name and return
                ' Nothing; they differ only in the debug exit text.
                Call ReportError($"opening a connection to the database server '{ssSqlSettings.ServerNameInstance}'", connectException, False)
                ___BRDebug.ExitMethod("failed to open connection (sqlexception)")
                Return Nothing
            Catch ex As Exception
                Call ReportError($"opening a connection to the database server '{ssSqlSettings.ServerNameInstance}'", ex, False)
                ___BRDebug.ExitMethod("failed to open connection")
                Return Nothing
            End Try
        End Using
        ' An empty list means the server answered but every database was filtered out or could not
        ' be accessed.
        If dbList.Count <= 0 Then
            MessageBox.Show("The database server does not have any accessible databases, you may need to check the Server Name or instance, and verify the Username and password are valid", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Warning, "NO databases")
            Return Nothing
        End If

        'check database name
        Dim dni As New ConcurrentBag(Of String)

        Using w As New WaitCursor
            ' Each candidate is checked on its own thread, so results go into a ConcurrentBag,
            ' which accepts adds from many threads at once. ForEach blocks until every name has
            ' been handled, so dni is complete once the wait cursor is released.
            Parallel.ForEach(dbList,
        Sub(dbName As String)
            ' This outer Catch also absorbs connection failures, so a database that cannot be
            ' opened is left out rather than ending the prompt.
            Try
                If silentMode Then
                    ' The catalog is appended to the server connection string as text, giving one
                    ' connection per candidate database.
                    Using connect As New SqlClient.SqlConnection(ssSqlSettings.ConnectionString & "Initial Catalog=" & dbName & ";")
                        connect.Open()
                        ' A database qualifies only if counting DID in the AUDIO table succeeds
                        ' through ExecuteScalarRetry. Any exception, for example when the table
                        ' does not exist, skips the Add and leaves the database out.
                        Try
                            Using cmd As New SqlClient.SqlCommand("SELECT Count(DID) From AUDIO", connect)
                                DatabaseMethods.ExecuteScalarRetry(cmd, 5, 250)
                            End Using
                            'if we found a database - then add it to the list **********************************
                            dni.Add(dbName)
                        Catch ex As Exception
                            'intentionally don't nothing here
                        End Try

                    End Using
                Else
                    ' In interactive mode every listed database is accepted without probing; the
                    ' user chooses among them below.
                    dni.Add(dbName)
                End If
            Catch
            End Try
        End Sub)
        End Using

        ' In silent mode this is reached when no database held a readable AUDIO table. In
        ' interactive mode dni equals dbList, so this check repeats the earlier one.
        If dni.Count <= 0 Then
            MessageBox.Show("The database server does not have any accessible databases, you may need to check the Server Name or instance, and verify the Username and password are valid", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Warning, "NO databases")
            Return Nothing
        End If

        ' A ConcurrentBag has no defined order. When several databases qualify in silent mode, the
        ' one FirstOrDefault returns is therefore not chosen by name.
        If silentMode Then
            Return New ImportDataSourceInfoFortyTwoNet With {
                .SqlConnectionSettings = ssSqlSettings,
                .DatabaseName = dni.FirstOrDefault
            }
        End If

        'let the user pick the database
        Dim dbInfo As List(Of DatabaseDescription) = New List(Of DatabaseDescription)
        ' Names are sorted alphabetically for the picker, because the order of the bag depends on
        ' thread timing.
        For Each sName In (From d As String In dni Order By d)
            dbInfo.Add(New DatabaseDescription With {
                                .Description = sName,
                                .DBName = sName,
                                .DBConnect = ssSqlSettings.ConnectionString,
                                .DatabaseType = CType(-1, DatabaseDescription.DatabaseTypeEnum)
                            })
        Next
        ' Editing is turned off and "d42Database" is passed as the preselected database. A blank
        ' result is treated as a cancel below.
        Dim selectedDatabaseName As String = SelectDatabaseWindow.Show(parentWindow, dbInfo, "Select 42 Net database to import from", New SelectDatabaseParams With {.AllowEditing = False,
                                       .SelectedDatabase = "d42Database"})
        If String.IsNullOrWhiteSpace(selectedDatabaseName) Then
            ___BRDebug.ExitMethod2(DebugMode.Warning, "no database selected by user")
            Return Nothing
        End If
        ' The same settings object from the server prompt is handed on. Every later stage builds
        ' its connections from it together with the chosen name.
        Return New ImportDataSourceInfoFortyTwoNet With {
                                                          .SqlConnectionSettings = ssSqlSettings,
                                                          .DatabaseName = selectedDatabaseName}
    End Function

    ''' <summary>
    ''' Creates or refreshes one target category attribute per source song category and records the
    ''' pairing in source.CategoryMappings. It returns False if the source object is of another
    ''' type, if an attribute write fails or if the database read throws. Only tblMDSongCategory is
    ''' read, so the map holds song categories alone.
    ''' </summary>
    Public Overrides Async Function ImportAttributeNamesAsync(parentWindow As Window, sourceBase As ImportDataSourceInfoBase) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Warning, "")
        Metrics.TrackEvent("ImportAttributeNames")
        If TypeOf sourceBase IsNot ImportDataSourceInfoFortyTwoNet Then
            ___BRDebug.ExitMethod2(DebugMode.Warning, "Invalid DataSource Object")
            Return False
        End If
        Dim source As ImportDataSourceInfoFortyTwoNet = DirectCast(sourceBase, ImportDataSourceInfoFortyTwoNet)
        'ensure we have an empty categories list
        source.CategoryMappings = New Dictionary(Of Integer, StationAttribute)
        Using wc As New WaitCursor
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", "Reading existing Station Attributes")
            source.Progress?.AddAction("Importing Category Names")
            ' Every existing category attribute is loaded once so each source row can be matched
            ' in memory. Newly written attributes are appended to this list as the loop goes.
            Dim existingAttributes = Await My.Application.MyriadDatabase.ReadStationAttributesAsync(0, MediaItemTypes.NotSet, AttributeTypeInfo.AttributesTypeEnum.Category, False)
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", "Importing FortyTwoNet Categories")
            'source database has different categories for songs, jingles and commercials
            'myriad doesn't - so we need to import (or find existing), then keep mappings of
            'the source categories to the myriad categories
            Try
                ' The connection is opened by catalog name from the stored settings. An exception
                ' here is caught below and ends the stage with False.
                Using connect As SqlClient.SqlConnection = Await source.SqlConnectionSettings.GetDatabaseConnectionAsync(source.DatabaseName, False)
                    Dim itemType As MediaItemTypes

                    Dim sSql As String = ""
                    itemType = MediaItemTypes.Song
                    ' Categories with ID 0 or below are excluded. Ordering by ID means new
                    ' attributes are created in source ID order.
                    sSql = "SELECT [ID],[ShortTitle],[title]   FROM tblMDSongCategory WHERE [ID]>0 ORDER BY Id"

                    Using cmd As New SqlClient.SqlCommand(sSql, connect)
                        Using dr = Await cmd.ExecuteReaderAsync

                            Do While Await dr.ReadAsync
                                ' The source ID becomes the attribute number and the dictionary
                                ' key; Title, not ShortTitle, supplies the description.
                                Dim s42CategoryId As Integer = DatabaseMethods.SafeItem(dr, "Id", 0)
                                Dim tmpName As String = DatabaseMethods.SafeItem(dr, "Title", "")
                                ' A match needs item type Song, attribute type Category and an
                                ' attribute number equal to the source category ID. Example:
                                ' source category 7 "Oldies" matches the existing Song category
                                ' numbered 7, whatever its current description.
                                Dim mc As StationAttribute = existingAttributes.Where(Function(x) x.ItemType = itemType AndAlso x.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category AndAlso x.AttributeNumber = s42CategoryId).FirstOrDefault
                                If mc Is Nothing Then
                                    ' A new attribute takes the source ID as its number and the
                                    ' source Title as its description. The first constructor
                                    ' argument is passed as 0.
                                    mc = New StationAttribute(0, itemType, AttributeTypeInfo.AttributesTypeEnum.Category, s42CategoryId, tmpName)
                                    ' A failed write ends the whole stage with False. Categories
                                    ' mapped before this row stay in the dictionary.
                                    If My.Application.MyriadDatabase.WriteStationAttribute(mc, False) = False Then
                                        ___BRDebug.ExitMethod2(DebugMode.Warning, "Failed to write new attribute")
                                        Return False
                                    End If
                                    ' Adding the new attribute to the in-memory list keeps later
                                    ' rows from creating a second attribute with the same number.
                                    existingAttributes.Add(mc)
                                    source.CategoryMappings.Add(s42CategoryId, mc)
                                Else
                                    ' A description is rewritten only when it differs beyond
                                    ' letter case. Example: "oldies" against "Oldies" causes no
                                    ' database write.
                                    If mc.Description.Equals(tmpName, StringComparison.InvariantCultureIgnoreCase) = False Then
                                        mc.Description = tmpName
                                        If My.Application.MyriadDatabase.WriteStationAttribute(mc, False) = False Then
                                            ___BRDebug.ExitMethod2(DebugMode.Warning, "Failed to write new attribute")
                                            Return False
                                        End If
                                    End If
                                    ' The same attribute object is mapped whether or not its
                                    ' description was updated. A repeated source ID would make Add
                                    ' throw, which the Catch below turns into False.
                                    source.CategoryMappings.Add(s42CategoryId, mc)
                                End If
                            Loop
                        End Using
                    End Using
                End Using
                ' Progress is set to 100 and marked successful only when every row was read and
                ' written without an early return.
                If source.Progress IsNot Nothing Then
                    source.Progress.CurrentActionProgress = 100
                    source.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
                End If
                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Imported and mapped {source.CategoryMappings.Count} FortyTwoNet Categories")
            Catch ex As Exception
                ' Any connection, query or mapping exception ends the stage with False after
                ' ReportError. Mappings added before the failure remain in the dictionary.
                wc.DisableCursorOverride = True
                ReportError("reading the categories from the FortyTwoNet database", ex, False)
                ___BRDebug.ExitMethod2(DebugMode.Warning, "")
                Return False
            End Try
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Imports songs, then jingles, then commercials, and returns the sum of the three counts. It
    ''' returns -1 without importing when params is Nothing, when the source is not a FortyTwoNet
    ''' source, or when the user declines to continue without category mappings. Each step returns
    ''' -1 when its query fails, and that -1 is added into the sum as it is.
    ''' </summary>
    Public Overrides Async Function ImportMediaItemsAsync(parentWindow As Window, sourceBase As ImportDataSourceInfoBase, params As ImportMediaParams, silentMode As Boolean) As Task(Of Integer)
        ___BRDebug.EnterMethod2(DebugMode.Warning, "")
        If params Is Nothing Then
            ' The message box is shown even in silent mode, since this check comes before any
            ' silentMode test.
            MessageBox.Show("No import Parameters were supplied to the Import Media system", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Warning, "No params supplied")
            Return -1
        End If

        If TypeOf sourceBase IsNot ImportDataSourceInfoFortyTwoNet Then
            ___BRDebug.ExitMethod2(DebugMode.Warning, "Invalid DataSource Object")
            Return -1
        End If
        Dim source As ImportDataSourceInfoFortyTwoNet = DirectCast(sourceBase, ImportDataSourceInfoFortyTwoNet)
        ' The question is asked only in interactive mode and only when no mappings exist. Its
        ' default button is No, so pressing Enter stops the import. In silent mode the import goes
        ' ahead without mappings.
        If silentMode = False AndAlso source.CategoryMappings.Count = 0 AndAlso MessageBox.Show("The Upgrade Utility could not find any Category Mappings to map FortyTwoNet Audio items to Myriad Media Item Categories - this can happen if FortyTwoNet does have any categories defined.

    This means that audio items will still be imported, but they will be left in the 'HELD' category and you will need to manually assign a category to each item (or use the mass change feature).

    Do you want to continue?", GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
            ___BRDebug.ExitMethod2(DebugMode.Warning, "No category mappings")
            Return -1
        End If

        ' A single progress action is added for all three steps, and each step drives its
        ' percentage from 0 again.
        source.Progress?.AddAction("Importing Songs")

        Dim importedCount As Integer
        Dim imported42JinglesCount As Integer
        ' One WaitCursor spans all three steps. It is passed into each one so a step can turn off
        ' the cursor override before reporting an error.
        Using wc As New WaitCursor
            ' Each step receives a starting count and adds its successes to it. Both variables are
            ' still 0 when passed here, so each step returns only its own count.
            importedCount = Await ImportSongsAsync(params, source, parentWindow, importedCount, wc)
            imported42JinglesCount = Await ImportJinglesAsync(params, source, parentWindow, imported42JinglesCount, wc)
            ' Commercials run last and always start from 0.
            Dim imported42CommercialsCount As Integer = Await ImportCommercialsAsync(params, source, parentWindow, 0, wc)
            Return importedCount + imported42JinglesCount + imported42CommercialsCount
        End Using
    End Function

    ''' <summary>
    ''' Reads t42Song rows in order and imports each one's audio as a Song. It returns importedCount
    ''' plus the number of successful imports, or -1 if the connection or query fails. Per-row
    ''' failures are logged and skipped. A Cancel in the missing-file dialogs ends the loop early,
    ''' but the count so far is still returned.
    ''' </summary>
    Private Async Function ImportSongsAsync(params As ImportMediaParams, source As ImportDataSourceInfoFortyTwoNet, parentWindow As Window, importedCount As Integer, wc As WaitCursor) As Task(Of Integer)
        Dim sCurrentProgress As Integer
        Try
            Using connect As SqlClient.SqlConnection = Await source.SqlConnectionSettings.GetDatabaseConnectionAsync(source.DatabaseName, False)
                ' Songs join their primary category with an INNER JOIN, so a song whose
                ' md_07_PrimCat has no tblMDSongCategory row is not returned. Performers,
                ' publisher, author and role use LEFT OUTER JOINs and may come back NULL. The date
                ' fields hold seconds after 1970-01-01, which DateAdd turns into datetime values.
                ' ExtId is TRY_CAST to int and is NULL when the text is not a whole number.
                Dim sSql As String = "SELECT   
            t42Song.ID AS SongID, t42Song.dataID as dataId,
		    t42Song.md_00_Title as ItemTitle, 
		    tblMDPerformer_1.title AS ArtistName1, t42Song.md_00_Perf1ID as ArtistId1,
		    tblMDPerformer_2.title AS ArtistName2, t42Song.md_00_Perf2ID as ArtistId2,
		    tblMDPerformer_3.title as ArtistName3, t42Song.md_00_Perf3ID as ArtistId3,
		    TRY_CAST(t42Song.md_00_ExtID as int) as ExtId, 
		    t42Song.md_00_ExtID  as OriginalExtId, 
		    t42Song.md_00_Version as CopyrightCustom2,
            t42Song.md_07_StartCue  as MediaStartMs, 
		    t42Song.md_07_Intro1 AS IntroEndMs, 
		    t42Song.md_07_HookStart as HookStartMs, t42Song.md_07_HookEnd as hookEndMs, 
		    t42Song.md_07_NextCue  as ExtroOffsetMs, 
		    t42Song.md_07_EndCue   as MediaEndMs, 
            t42Song.md_00_MSLength as TotalLengthMs, 
		    t42Song.md_00_TitleAlt, 
            t42Song.md_00_Year AS FirstReleaseYear, 
		    t42Song.md_00_Publisher, tblMDPublisher_1.Title as PublisherTitle,
		    t42Song.md_00_Volume, 
		    DateAdd(ss, t42Song.md_00_FirstDay, '1970') as StartDateUtc,
		    DateAdd(ss, t42Song.md_00_LastDay, '1970') as EndDateUtc,
		    DateAdd(ss, t42Song.md_00_DayOfDeletion, '1970') as DeleteDateUtc,
            DateAdd(ss, t42Song.md_03_DataCreationDate, '1970') as CreatedDateUtc,
		    DateAdd(ss, t42Song.md_03_DataModifyDate, '1970') as LastModifiedDateUtc,
            DateAdd(ss, t42Song.md_03_CopyrightExpirationDate, '1970') as CopyrightExpirationDateUtc,
		    t42Song.md_03_MFNID,
            t42Song.md_05_Rights, 
		    t42Song.md_07_Bpm, 
		    t42Song.md_07_PrimCat as CategoryId, tblMDSongCategory_1.title as Category,
		    t42Song.md_07_HighCat,
		    t42Song.md_00_TitleItem as ItemDescription,
		    t42Song.md_00_Classification, 
		    t42Song.md_00_Format as AudioFormat
						      
    FROM  t42Song INNER JOIN
            tblMDSongCategory AS tblMDSongCategory_1 ON t42Song.md_07_PrimCat = tblMDSongCategory_1.ID LEFT OUTER JOIN
            tblMDAuthor AS tblMDAuthor_1 ON t42Song.md_00_Author1 = tblMDAuthor_1.ID LEFT OUTER JOIN
            tblMDPublisher AS tblMDPublisher_1 ON t42Song.md_00_Publisher = tblMDPublisher_1.ID LEFT OUTER JOIN
            tblMDPerformer AS tblMDPerformer_2 ON t42Song.md_00_Perf2ID = tblMDPerformer_2.ID LEFT OUTER JOIN
            tblMDPerformerRole AS tblMDPerformerRole_1 ON t42Song.md_00_PerfRole = tblMDPerformerRole_1.ID LEFT OUTER JOIN
            tblMDPerformer AS tblMDPerformer_3 ON t42Song.md_00_Perf3ID = tblMDPerformer_3.ID LEFT OUTER JOIN
            tblMDPerformer AS tblMDPerformer_1 ON t42Song.md_00_Perf1ID = tblMDPerformer_1.ID"
                ' With ranges on, the filter and sort use the numeric ExtID when it also serves as
                ' the media ID, and dataID otherwise. Rows whose ExtID does not convert are NULL
                ' and fail both comparisons, so they are left out.
                If source.ImportUsingDatabaseRanges = True Then
                    If source.ImportUsingExtIdAsMediaId = True Then
                        sSql &= " WHERE TRY_CAST(t42Song.md_00_ExtID as int)>=@StartMediaId AND TRY_CAST(t42Song.md_00_ExtID as int)<=@EndMediaId ORDER BY TRY_CAST(t42Song.md_00_ExtID as int)"
                    Else
                        sSql &= " WHERE t42Song.dataID >=@StartMediaId AND t42Song.dataID <=@EndMediaId ORDER BY t42Song.dataId "
                    End If
                Else
                    ' Without ranges every song is read, ordered by dataID.
                    sSql &= " ORDER BY t42Song.dataId"
                End If
                sCurrentProgress = 0
                Using cmd As New SqlClient.SqlCommand(sSql, connect)
                    If source.ImportUsingDatabaseRanges = True Then
                        ' Parameters are bound only when the WHERE clause that names them was
                        ' appended.
                        cmd.Parameters.AddWithValue("@StartMediaId", params.StartMediaID)
                        cmd.Parameters.AddWithValue("@EndMediaId", params.EndMediaID)
                    End If
                    Using dr As SqlClient.SqlDataReader = Await cmd.ExecuteReaderAsync
                        ' fortyTwoNetPath and copyFilesToMyriad last for the whole read loop. Once
                        ' the user picks an audio folder, every later file name is looked for
                        ' there. copyFilesToMyriad records the answer to the skip-missing-files
                        ' question for the rest of this step only.
                        Dim fortyTwoNetPath As String = Nothing
                        Dim copyFilesToMyriad As Boolean = False
                        Do While Await dr.ReadAsync
                            ' Starts as the numeric ExtID, with 0 as the default when it is NULL.
                            ' It drives progress and, when ImportUsingExtIdAsMediaId is True, is
                            ' the target media ID used below.
                            Dim currentMediaId As Integer = DatabaseMethods.SafeItem(dr, "ExtId", 0)
                            Dim newProgress As Double
                            If source.Progress IsNot Nothing Then
                                ' Progress is the position of the current ID within the requested
                                ' range. Example: StartMediaID 1000, EndMediaID 1999 and ID 1500
                                ' give 100 × 500 / 1000 = 50. The bar is updated only when the
                                ' rounded percentage changes, so rows that land on the same value
                                ' cause no update.
                                newProgress = 100 * ((currentMediaId - params.StartMediaID) / (params.EndMediaID - params.StartMediaID + 1))
                                If Math.Round(newProgress) <> sCurrentProgress Then
                                    sCurrentProgress = Math.Round(newProgress)
                                    source.Progress.CurrentActionProgress = sCurrentProgress
                                End If
                            End If

                            ' A fresh parameter object per row keeps forced values from one song
                            ' from carrying over to the next.
                            Dim importParams As MyriadMedia.ImportMediaFileParams = New MyriadMedia.ImportMediaFileParams
                            ' The audio file name is built from dataID rather than read from the
                            ' database: "D", the ID padded to seven digits, then ".rad". Example:
                            ' dataID 4521 gives D0004521.rad. Until a folder is chosen this is a
                            ' bare file name with no directory.
                            Dim originalFilePath As String = "D" & DatabaseMethods.SafeItem(dr, "dataID", 0).ToString("0000000") & ".rad"
                            If String.IsNullOrWhiteSpace(originalFilePath) Then Continue Do
                            'create a full path for the filename
                            If fortyTwoNetPath > "" Then originalFilePath = IO.Path.Combine(fortyTwoNetPath, IO.Path.GetFileName(originalFilePath))

                            ' The format is mp3 when the Format text contains "mp3" in any letter
                            ' case, and rad otherwise. This sets the extension of the copy passed
                            ' to the importer.
                            Dim audioFileFormat As AudioFormat.FormatTypeEnum = AudioFormat.FormatTypeEnum.rad
                            Dim audioStr As String = DatabaseMethods.SafeItem(dr, "AudioFormat", "")
                            If audioStr > "" AndAlso audioStr.IndexOf("mp3", StringComparison.InvariantCultureIgnoreCase) >= 0 Then audioFileFormat = AudioFormat.FormatTypeEnum.mp3
                            ' newFileExtractedPath is the same path with the format's extension.
                            ' The row counts as found if either the .rad file or an existing file
                            ' with that extension is present.
                            Dim newFileExtractedPath As String = IO.Path.ChangeExtension(originalFilePath, MultimediaMethods.GetAudioFileExtension(audioFileFormat))
                            Dim fileExists As Boolean = False
                            If CheckFileExists(originalFilePath) Then
                                fileExists = True
                            ElseIf CheckFileExists(newFileExtractedPath) = True Then
                                fileExists = True
                            End If
                            ' Before any folder is chosen, the user is asked whether to look in
                            ' another folder. After a folder is chosen, they are asked instead
                            ' whether to skip missing files, and the folder is not asked for again
                            ' in this step.
                            If fileExists = False Then
                                Dim msg As String
                                'if user doesn't need to skip non existent audio, then ask them
                                msg = $"cannot find file '{originalFilePath}'"
                                ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                ' Once a folder is set, every branch of this Select leaves the
                                ' iteration or the loop, so the folder question below is reached
                                ' only while no folder has been chosen.
                                If fortyTwoNetPath > "" Then
                                    'We think we have changed the path to check for audio.  if we already User selected No to skip, files, then just get the file, else ask if need to skip 
                                    If copyFilesToMyriad = True Then Continue Do
                                    ' No default button is passed for this question, unlike the
                                    ' folder question below.
                                    Select Case MessageBox.Show($"Do you want the Upgrade tool to skip any files it can't find and just import those that are available in: 

    '{fortyTwoNetPath}", GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                                        Case MessageBoxResult.Yes
                                            copyFilesToMyriad = True
                                            Continue Do
                                        ' Cancel ends the loop. The songs imported so far are kept
                                        ' and the step still reports success below.
                                        Case MessageBoxResult.Cancel
                                            msg = "user cancelled skipping missing files"
                                            ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                            Exit Do
                                        ' No skips only this file, and the same question is asked
                                        ' again at the next missing file.
                                        Case MessageBoxResult.No
                                            copyFilesToMyriad = False
                                            Continue Do
                                        ' Closing the dialog counts as skipping this file.
                                        Case Else
                                            Continue Do
                                    End Select
                                End If

                                'we are not in the process of changing the path to search for items - so ask what we should do
                                Dim userSelection As MessageBoxResult = MessageBox.Show(String.Format($"The file '{originalFilePath}' could not be found, do you want to check a different folder?"), GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes)
                                Select Case userSelection
                                    Case MessageBoxResult.No
                                        'OK, just skip - leave the "not found" path in the database
                                        Continue Do
                                    ' Cancel ends the song loop, but the jingle and commercial
                                    ' steps still run afterwards.
                                    Case MessageBoxResult.Cancel
                                        'OK, stop here.
                                        msg = "user cancelled audio path change question"
                                        ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                        Exit Do
                                    Case Else
                                        'show a folder browser for the new path
                                        Dim newFortyTwoNetPath As String = GaldeLio.Common6.UI.BrowseForFolder.ShowDialog(parentWindow, "Where are the audio files located?", IO.Path.GetDirectoryName(originalFilePath))
                                        ' A blank folder result ends the loop, in the same way as
                                        ' Cancel.
                                        If String.IsNullOrWhiteSpace(newFortyTwoNetPath) Then
                                            'if no path was selected, then assume they want to cancel the whole process
                                            msg = "user cancelled audio path browser"
                                            ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                            Exit Do
                                        End If
                                        ' The chosen folder is kept for all later rows, and both
                                        ' candidate paths for this row are rebuilt inside it.
                                        fortyTwoNetPath = newFortyTwoNetPath
                                        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Changed audio search folder to : '{fortyTwoNetPath}'")
                                        originalFilePath = IO.Path.Combine(newFortyTwoNetPath, IO.Path.GetFileName(originalFilePath))
                                        newFileExtractedPath = IO.Path.ChangeExtension(originalFilePath, MultimediaMethods.GetAudioFileExtension(audioFileFormat))
                                        ' If the file is still missing in the chosen folder, the
                                        ' user is told and this row is skipped, but the folder
                                        ' stays set for later rows.
                                        If CheckFileExists(originalFilePath) = False AndAlso CheckFileExists(newFileExtractedPath) = False Then
                                            MessageBox.Show($"The audio file '{IO.Path.GetFileName(originalFilePath)}'could not be found in '{newFortyTwoNetPath}'", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                            Continue Do
                                        End If
                                End Select


                            End If
                            ' Cue points are in milliseconds. MediaEndMs is treated as a distance
                            ' back from the end of the audio, so mediaEnd = TotalLengthMs −
                            ' MediaEndMs. A NULL end cue reads as −1, which puts mediaEnd one past
                            ' the total length.
                            Dim totalLength As Integer = DatabaseMethods.SafeItem(dr, "TotalLengthMs", 0)
                            Dim mediaStart As Integer = DatabaseMethods.SafeItem(dr, "MediaStartMs", -1)
                            Dim mediaEnd As Integer = totalLength - DatabaseMethods.SafeItem(dr, "MediaEndMs", -1)
                            Dim extro As Integer = mediaEnd
                            ' A forced media window is set when a start cue exists or the end is
                            ' trimmed. Example: total 200000, start cue 1500 and end cue 4000 give
                            ' a window from 1500 to 196000 ms.
                            If mediaStart >= 0 OrElse mediaEnd < totalLength Then
                                importParams.Settings.ForceMediaLength = New MediaTiming(TimeSpan.FromMilliseconds(mediaStart), TimeSpan.FromMilliseconds(mediaEnd))
                                If mediaEnd < extro Then extro = mediaEnd
                            End If

                            ' Title, description, release year and artist names from the source
                            ' row override whatever the importer would read from the audio file.
                            importParams.Settings.ForceItemTitle = DatabaseMethods.SafeItem(dr, "ItemTitle", "")
                            ' Up to three performers are kept, in slot order. A slot counts only
                            ' when its ID is above 0 and its name is not blank. The list is
                            ' created on the first performer, so a song with none leaves
                            ' ForceArtistNames unset.
                            For number As Integer = 1 To 3
                                Dim performer As String = DatabaseMethods.SafeItem(dr, $"ArtistName{number}", "")
                                Dim performerId As Double = DatabaseMethods.SafeItem(dr, $"ArtistId{number}", "")
                                If performerId > 0 AndAlso String.IsNullOrWhiteSpace(performer) = False Then
                                    If importParams.Settings.ForceArtistNames Is Nothing Then importParams.Settings.ForceArtistNames = New List(Of String)
                                    importParams.Settings.ForceArtistNames.Add(performer)
                                End If
                            Next
                            importParams.Settings.ForceItemDescription = DatabaseMethods.SafeItem(dr, "ItemDescription", "")
                            ' A NULL year is passed through as 0 from the SafeItem default.
                            importParams.Settings.ForceFirstReleaseYear = DatabaseMethods.SafeItem(dr, "FirstReleaseYear", 0)
                            importParams.Settings.ForceCopyrightCustom2 = DatabaseMethods.SafeItem(dr, "CopyrightCustom2", "").Trim
                            ' ExtId here is the integer TRY_CAST column read back as text. It is
                            ' NULL for a non-numeric source ExtID, so no external reference is
                            ' forced in that case.
                            Dim strExtId As String = DatabaseMethods.SafeItem(dr, "ExtId", CType(Nothing, String)) 'this is a text value, but seems to be a number
                            If String.IsNullOrWhiteSpace(strExtId) = False Then importParams.Settings.ForceExternalReference = strExtId
                            Dim tmpInt As Integer = DatabaseMethods.SafeItem(dr, "IntroEndMs", -1) 'Deliberate untrimmed intro (doesn't take start/end time into account)
                            ' The intro end is forced only for positive values. A 0 or NULL leaves
                            ' it to the importer.
                            If tmpInt > 0 Then importParams.Settings.ForceIntroEnd = TimeSpan.FromMilliseconds(tmpInt)
                            Dim extroOffset As Integer = DatabaseMethods.SafeItem(dr, "ExtroOffsetMs", -1) 'Deliberate untrimmed extro offset  (doesn't take start/end time into account)
                            ' The extro is the trimmed end minus the next-cue offset. Example:
                            ' mediaEnd 196000 and ExtroOffsetMs 8000 give an extro at 188000 ms.
                            ' With no offset, the extro equals mediaEnd.
                            If extroOffset > 0 Then extro -= extroOffset
                            ' The extro is forced for every song, including those with no offset.
                            importParams.Settings.ForceExtro = TimeSpan.FromMilliseconds(extro)
                            Dim hookStartMs As Integer = DatabaseMethods.SafeItem(dr, "HookStartMs", -1)
                            If hookStartMs > 0 Then
                                Dim hookEndms As Integer = DatabaseMethods.SafeItem(dr, "hookEndMs", -1)
                                ' A hook is kept only when both ends are positive, it starts after
                                ' the intro end and it ends at least 2 ms before the extro.
                                ' Example: with intro 12000 and extro 188000, a hook from 60000 to
                                ' 75000 is kept, while one starting at 10000 is dropped.
                                If hookStartMs > 0 And hookEndms > 0 AndAlso hookStartMs > tmpInt AndAlso hookEndms < extro - 1 Then
                                    importParams.Settings.ForceHookStart = TimeSpan.FromMilliseconds(hookStartMs)
                                    importParams.Settings.ForceHookEnd = TimeSpan.FromMilliseconds(hookEndms)
                                End If
                            End If

                            importParams.Settings.ForceItemType = MediaItemTypes.Song
                            ' Category 0 means none. A category with no entry in CategoryMappings,
                            ' for example because ImportAttributeNamesAsync was not run, leaves
                            ' the song without a forced attribute.
                            Dim categoryId As Integer = DatabaseMethods.SafeItem(dr, "CategoryId", 0)
                            If categoryId <> 0 Then
                                Dim newAttribute As StationAttribute = Nothing
                                If source.CategoryMappings.TryGetValue(categoryId, newAttribute) Then importParams.Settings.AddForceAttribute(newAttribute)
                            End If
                            Dim startDate As Date = DatabaseMethods.SafeItem(dr, "StartDateUtc", Date.MinValue)
                            ' DateAdd returns a date with no kind, so it is labelled UTC without
                            ' shifting its value. A NULL comes back as Date.MinValue and sets
                            ' nothing.
                            If startDate > Date.MinValue Then importParams.Settings.ForceStartDateUtc = DateTime.SpecifyKind(startDate, DateTimeKind.Utc)
                            Dim endDate As Date = DatabaseMethods.SafeItem(dr, "EndDateUtc", Date.MinValue)
                            If endDate > Date.MinValue Then importParams.Settings.ForceEndDateUtc = DateTime.SpecifyKind(endDate, DateTimeKind.Utc)

                            Dim dMedia As MyriadDatabaseCore6.MyriadMedia = My.Application.MyriadDatabase.Media
                            ' When the ExtID is not the media ID, an item that already carries the
                            ' same external reference is reused, so a repeated import lands on the
                            ' same ID. Otherwise the first free Song ID is taken.
                            If source.ImportUsingExtIdAsMediaId = False Then
                                'find the next available media ID in the source
                                Dim existingExternalRefMedia As Integer = 0
                                Dim externalRef As String = importParams.Settings.ForceExternalReference
                                If externalRef > "" Then existingExternalRefMedia = Await dMedia.FindMediaIdByExternalReferenceAsync(externalRef, False)
                                If existingExternalRefMedia <= 0 Then
                                    ' ForceIsSweeper counts as False when it has no value.
                                    existingExternalRefMedia = dMedia.FindFirstAvailableIdByItemType(importParams.Settings.ForceItemType, If(importParams.Settings.ForceIsSweeper, False), False, False)
                                End If
                                ' A negative result means no ID could be found. The row is logged
                                ' and skipped rather than ending the loop.
                                If existingExternalRefMedia < 0 Then
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Couldn't resolve a Media ID to import: '{importParams.Settings.ForceItemTitle}' into")
                                    Continue Do
                                End If
                                currentMediaId = existingExternalRefMedia
                            End If

                            ' Existing content at the target ID is replaced only if it is not
                            ' newer than the source. It is deleted when the target item has no
                            ' modification date, or when its UTC modification time is at or before
                            ' the source's LastModifiedDateUtc. A NULL source date is compared as
                            ' Date.MaxValue, so it always allows the delete. An item without
                            ' length is left for the import to write over.
                            Dim item As MediaItem = dMedia.ReadItem(currentMediaId, False)
                            If item IsNot Nothing AndAlso item.HasLength Then
                                'check if existing item is newer than the item from FortyTwoNet - if so - then DO NOT delete it
                                If item.LastModifiedDateTime Is Nothing OrElse (CType(item.LastModifiedDateTime, Date).ToUniversalTime <= DatabaseMethods.SafeItem(dr, "LastModifiedDateUtc", Date.MaxValue)) Then
                                    'ok, lets delete the previously imported version
                                    Await dMedia.DeleteItemAsync(currentMediaId, Nothing, False)
                                Else
                                    ' A newer target item wins and the source row is skipped
                                    ' without being counted.
                                    Continue Do
                                End If
                            End If
                            ' The importer is given a copy named with the format's extension.
                            ' weCreatedExtractedFile records whether this row made that copy, so
                            ' that only such copies are deleted afterwards and files already there
                            ' are left alone.
                            Dim weCreatedExtractedFile As Boolean = False
                            Try
                                ' IO.File.Copy throws if the source file has vanished since the
                                ' existence check. That exception is caught below as a failed row.
                                If CheckFileExists(newFileExtractedPath) = False Then
                                    'ok, copy the file to the same folder as the rad file
                                    IO.File.Copy(originalFilePath, newFileExtractedPath)
                                    weCreatedExtractedFile = True
                                End If
                                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Importing: '{importParams.Settings.ForceItemTitle}' into {currentMediaId}")
                                Dim importedResult As MyriadMedia.ImportMediaFileResult = Await dMedia.ImportMediaFileAsync(currentMediaId, newFileExtractedPath, importParams, True)
                                ' importedCount rises only when the importer reports Success. A
                                ' failure is logged with its reason and the loop moves on.
                                If importedResult.Success = False Then
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Import FAILED: '{importParams.Settings.ForceItemTitle}' into {currentMediaId} - Reason: {importedResult.FailureReason}")
                                Else
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Imported '{importParams.Settings.ForceItemTitle}' into {currentMediaId}")
                                    importedCount += 1
                                End If
                            Catch ex As Exception
                                ' An exception during the copy or the import is reported and
                                ' logged with its message, and the loop continues with the next
                                ' row.
                                Dim errorMsg As String = ReportError("importing the media item", ex, True)
                                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Import FAILED: '{importParams.Settings.ForceItemTitle}' into {currentMediaId} - Reason: {errorMsg}")
                            Finally
                                ' Finally runs after success, failure and exception alike, so a
                                ' copy made here does not outlive its row.
                                If weCreatedExtractedFile = True Then
                                    Try
                                        DFSDelete(newFileExtractedPath)
                                    Catch ex As Exception
                                        'intentionally do nothing, just try to delete the file we extracted (if by some miracle we didn't actually create an extracted file, then DfsDelete will silently let us try to delete a non-existent file)
                                    End Try
                                End If

                            End Try

                        Loop
                    End Using
                End Using
            End Using
            ' This is also reached after a Cancel ended the loop, so the step is marked 100% and
            ' successful in that case too.
            If source.Progress IsNot Nothing Then
                source.Progress.CurrentActionProgress = 100
                source.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
            End If
            ' The metric and the log report the running total, which includes the starting count
            ' passed in.
            Metrics.TrackEvent("ImportSongs", Common6.Metrics.GetPropertiesFromPairsArray("importedCount", importedCount), Nothing)
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Imported {importedCount} 42 Net songs")
            Return importedCount
        Catch ex As Exception
            wc.DisableCursorOverride = True
            ReportError("reading the audio  from the FortyTwoNet database", ex, False)
            ___BRDebug.ExitMethod2(DebugMode.Warning, "")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as ImportSongsAsync for dt42Jingle rows, imported as Jingle items. The
    ''' file name is "S" plus the jingle ID, there is no start or end trimming and no hook, no
    ''' category attribute is applied, and the extro is measured from the full length.
    ''' </summary>
    Private Async Function ImportJinglesAsync(params As ImportMediaParams, source As ImportDataSourceInfoFortyTwoNet, parentWindow As Window, importedCount As Integer, wc As WaitCursor) As Task(Of Integer)
        Dim sCurrentProgress As Integer
        Try
            Using connect As SqlClient.SqlConnection = Await source.SqlConnectionSettings.GetDatabaseConnectionAsync(source.DatabaseName, False)
                ' The INNER JOIN on tblMDAuthor means a jingle is read only when md_00_Author1
                ' matches an author row. The other joins are LEFT OUTER and may yield NULLs.
                Dim sSql As String = "SELECT  
		dt42Jingle.ID AS JingleID,
		dt42Jingle.md_00_Title as ItemTitle, 
		tblMDPerformer_1.title AS ArtistName1, dt42Jingle.md_00_Perf1ID as ArtistId1,
		tblMDPerformer_2.title AS ArtistName2, dt42Jingle.md_00_Perf2ID as ArtistId2,
		tblMDPerformer_3.title as ArtistName3, dt42Jingle.md_00_Perf3ID as ArtistId3,
		TRY_CAST(dt42Jingle.md_00_ExtID as int) as ExtId, 
		dt42Jingle.md_00_ExtID  as OriginalExtId, 
		dt42Jingle.md_07_Intro1 AS IntroEndMs, 
		dt42Jingle.md_07_NextCue  as ExtroOffsetMs, 
        dt42Jingle.md_00_MSLength as TotalLengthMs, 
		dt42Jingle.md_00_TitleAlt, 
        dt42Jingle.md_00_Year AS FirstReleaseYear, 
		dt42Jingle.md_00_Publisher, tblMDPublisher_1.Title as PublisherTitle,
		dt42Jingle.md_00_Volume, 
		DateAdd(ss, dt42Jingle.md_00_FirstDay, '1970') as StartDateUtc,
		DateAdd(ss, dt42Jingle.md_00_LastDay, '1970') as EndDateUtc,
		DateAdd(ss, dt42Jingle.md_00_DayOfDeletion, '1970') as DeleteDateUtc,
        DateAdd(ss, dt42Jingle.md_03_DataCreationDate, '1970') as CreatedDateUtc,
		DateAdd(ss, dt42Jingle.md_03_DataModifyDate, '1970') as LastModifiedDateUtc,
        DateAdd(ss, dt42Jingle.md_03_CopyrightExpirationDate, '1970') as CopyrightExpirationDateUtc,
		dt42Jingle.md_03_MFNID,
        dt42Jingle.md_05_Rights, 
		dt42Jingle.md_00_TitleItem as ItemDescription,
		dt42Jingle.md_00_Classification, 
		dt42Jingle.md_00_Format as AudioFormat
						  
FROM  dt42Jingle INNER JOIN
        tblMDAuthor AS tblMDAuthor_1 ON dt42Jingle.md_00_Author1 = tblMDAuthor_1.ID LEFT OUTER JOIN
        tblMDPublisher AS tblMDPublisher_1 ON dt42Jingle.md_00_Publisher = tblMDPublisher_1.ID LEFT OUTER JOIN
        tblMDPerformer AS tblMDPerformer_2 ON dt42Jingle.md_00_Perf2ID = tblMDPerformer_2.ID LEFT OUTER JOIN
        tblMDPerformerRole AS tblMDPerformerRole_1 ON dt42Jingle.md_00_PerfRole = tblMDPerformerRole_1.ID LEFT OUTER JOIN
        tblMDPerformer AS tblMDPerformer_3 ON dt42Jingle.md_00_Perf3ID = tblMDPerformer_3.ID LEFT OUTER JOIN
        tblMDPerformer AS tblMDPerformer_1 ON dt42Jingle.md_00_Perf1ID = tblMDPerformer_1.ID"
                ' With ranges on, the bounds apply to the numeric ExtID when it doubles as the
                ' media ID, and to the jingle ID otherwise.
                If source.ImportUsingDatabaseRanges = True Then
                    If source.ImportUsingExtIdAsMediaId = True Then
                        sSql &= " WHERE TRY_CAST(dt42jingle.md_00_ExtID as int)>=@StartMediaId AND TRY_CAST(dt42jingle.md_00_ExtID as int)<=@EndMediaId ORDER BY TRY_CAST(dt42jingle.md_00_ExtID as int)"
                    Else
                        sSql &= " WHERE dt42jingle.ID >=@StartMediaId AND dt42jingle.ID <=@EndMediaId ORDER BY dt42jingle.Id "
                    End If
                Else
                    sSql &= " ORDER BY dt42jingle.Id"
                End If

                sCurrentProgress = 0
                Using cmd As New SqlClient.SqlCommand(sSql, connect)
                    If source.ImportUsingDatabaseRanges = True Then
                        cmd.Parameters.AddWithValue("@StartMediaId", params.StartMediaID)
                        cmd.Parameters.AddWithValue("@EndMediaId", params.EndMediaID)
                    End If
                    Using dr As SqlClient.SqlDataReader = Await cmd.ExecuteReaderAsync
                        Dim fortyTwoNetPath As String = Nothing
                        Dim copyFilesToMyriad As Boolean = False
                        Do While Await dr.ReadAsync
                            ' As for songs, the numeric ExtID both drives progress and, with
                            ' ImportUsingExtIdAsMediaId on, becomes the target media ID.
                            Dim currentMediaId As Integer = DatabaseMethods.SafeItem(dr, "ExtId", 0)
                            Dim newProgress As Double
                            If source.Progress IsNot Nothing Then
                                ' Uses the same percentage formula as for songs. When ranges are
                                ' off, the values still come from params.StartMediaID and
                                ' params.EndMediaID.
                                newProgress = 100 * ((currentMediaId - params.StartMediaID) / (params.EndMediaID - params.StartMediaID + 1))
                                If Math.Round(newProgress) <> sCurrentProgress Then
                                    sCurrentProgress = Math.Round(newProgress)
                                    source.Progress.CurrentActionProgress = sCurrentProgress
                                End If
                            End If

                            Dim importParams As MyriadMedia.ImportMediaFileParams = New MyriadMedia.ImportMediaFileParams
                            ' Example: jingle ID 88 gives S0000088.rad.
                            Dim originalFilePath As String = "S" & DatabaseMethods.SafeItem(dr, "JingleID", 0).ToString("0000000") & ".rad"
                            If String.IsNullOrWhiteSpace(originalFilePath) Then Continue Do
                            'create a full path for the filename
                            If fortyTwoNetPath > "" Then originalFilePath = IO.Path.Combine(fortyTwoNetPath, IO.Path.GetFileName(originalFilePath))

                            Dim audioFileFormat As AudioFormat.FormatTypeEnum = AudioFormat.FormatTypeEnum.rad
                            Dim audioStr As String = DatabaseMethods.SafeItem(dr, "AudioFormat", "")
                            ' The format choice and the found-file test match the song step.
                            If audioStr > "" AndAlso audioStr.IndexOf("mp3", StringComparison.InvariantCultureIgnoreCase) >= 0 Then audioFileFormat = AudioFormat.FormatTypeEnum.mp3
                            Dim newFileExtractedPath As String = IO.Path.ChangeExtension(originalFilePath, MultimediaMethods.GetAudioFileExtension(audioFileFormat))
                            Dim fileExists As Boolean = False
                            If CheckFileExists(originalFilePath) Then
                                fileExists = True
                            ElseIf CheckFileExists(newFileExtractedPath) = True Then
                                fileExists = True
                            End If
                            If fileExists = False Then
                                Dim msg As String
                                'if user doesn't need to skip non existent audio, then ask them
                                msg = $"cannot find file '{originalFilePath}'"
                                ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                ' The missing-file dialogs behave as in the song step, with their
                                ' own folder and skip flag for jingles.
                                If fortyTwoNetPath > "" Then
                                    'We think we have changed the path to check for audio.  if we already User selected No to skip, files, then just get the file, else ask if need to skip 
                                    If copyFilesToMyriad = True Then Continue Do
                                    Select Case MessageBox.Show($"Do you want the Upgrade tool to skip any files it can't find and just import those that are available in: 

    '{fortyTwoNetPath}", GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                                        Case MessageBoxResult.Yes
                                            copyFilesToMyriad = True
                                            Continue Do
                                        Case MessageBoxResult.Cancel
                                            msg = "user cancelled skipping missing files"
                                            ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                            Exit Do
                                        Case MessageBoxResult.No
                                            copyFilesToMyriad = False
                                            Continue Do
                                        Case Else
                                            Continue Do
                                    End Select
                                End If
                                'we are not in the process of changing the path to search for items - so ask what we should do
                                Dim userSelection As MessageBoxResult = MessageBox.Show(String.Format($"The file '{originalFilePath}' could not be found, do you want to check a different folder?"), GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes)
                                Select Case userSelection
                                    Case MessageBoxResult.No
                                        'OK, just skip - leave the "not found" path in the database
                                        Continue Do
                                    Case MessageBoxResult.Cancel
                                        'OK, stop here.
                                        msg = "user cancelled audio path change question"
                                        ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                        Exit Do
                                    Case Else
                                        'show a folder browser for the new path
                                        Dim newFortyTwoNetPath As String = GaldeLio.Common6.UI.BrowseForFolder.ShowDialog(parentWindow, "Where are the audio files located?", IO.Path.GetDirectoryName(originalFilePath))
                                        If String.IsNullOrWhiteSpace(newFortyTwoNetPath) Then
                                            'if no path was selected, then assume they want to cancel the whole process
                                            msg = "user cancelled audio path browser"
                                            ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                            Exit Do
                                        End If
                                        ' The folder chosen here applies only to jingles; the
                                        ' commercial step starts again with no folder.
                                        fortyTwoNetPath = newFortyTwoNetPath
                                        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Changed audio search folder to : '{fortyTwoNetPath}'")
                                        originalFilePath = IO.Path.Combine(newFortyTwoNetPath, IO.Path.GetFileName(originalFilePath))
                                        newFileExtractedPath = IO.Path.ChangeExtension(originalFilePath, MultimediaMethods.GetAudioFileExtension(audioFileFormat))
                                        If CheckFileExists(originalFilePath) = False AndAlso CheckFileExists(newFileExtractedPath) = False Then
                                            MessageBox.Show($"The audio file '{IO.Path.GetFileName(originalFilePath)}'could not be found in '{newFortyTwoNetPath}'", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                            Continue Do
                                        End If
                                End Select

                            End If
                            ' The extro starts at the full length. Example: a total of 15000 with
                            ' ExtroOffsetMs 2000 gives an extro at 13000 ms; with no offset, the
                            ' extro is the full length.
                            Dim extro As Integer = DatabaseMethods.SafeItem(dr, "TotalLengthMs", 0) 'Deliberate untrimmed extro - doesn't take start/end time into account

                            importParams.Settings.ForceItemTitle = DatabaseMethods.SafeItem(dr, "ItemTitle", "")
                            ' Performer slots are filtered as for songs.
                            For number As Integer = 1 To 3
                                Dim performer As String = DatabaseMethods.SafeItem(dr, $"ArtistName{number}", "")
                                Dim performerId As Double = DatabaseMethods.SafeItem(dr, $"ArtistId{number}", "")
                                If performerId > 0 AndAlso String.IsNullOrWhiteSpace(performer) = False Then
                                    If importParams.Settings.ForceArtistNames Is Nothing Then importParams.Settings.ForceArtistNames = New List(Of String)
                                    importParams.Settings.ForceArtistNames.Add(performer)
                                End If
                            Next
                            importParams.Settings.ForceItemDescription = DatabaseMethods.SafeItem(dr, "ItemDescription", "")

                            importParams.Settings.ForceFirstReleaseYear = DatabaseMethods.SafeItem(dr, "FirstReleaseYear", 0)

                            Dim strExtId As String = DatabaseMethods.SafeItem(dr, "ExtId", CType(Nothing, String)) 'this is a text value, but seems to be a number
                            If String.IsNullOrWhiteSpace(strExtId) = False Then importParams.Settings.ForceExternalReference = strExtId

                            Dim tmpInt As Integer = DatabaseMethods.SafeItem(dr, "IntroEndMs", -1)
                            ' The intro end is forced only when positive.
                            If tmpInt > 0 Then importParams.Settings.ForceIntroEnd = TimeSpan.FromMilliseconds(tmpInt)
                            'OK, calculate the extro, now we have the intro value - then we can adjust it using the extro offset value
                            Dim extroOffset As Integer = DatabaseMethods.SafeItem(dr, "ExtroOffsetMs", -1)
                            If extroOffset > 0 Then extro -= extroOffset
                            importParams.Settings.ForceExtro = TimeSpan.FromMilliseconds(extro)

                            ' No CategoryMappings lookup is made for jingles, so they are imported
                            ' without a forced category attribute.
                            importParams.Settings.ForceItemType = MediaItemTypes.Jingle
                            Dim startDate As Date = DatabaseMethods.SafeItem(dr, "StartDateUtc", Date.MinValue)
                            If startDate > Date.MinValue Then importParams.Settings.ForceStartDateUtc = DateTime.SpecifyKind(startDate, DateTimeKind.Utc)
                            Dim endDate As Date = DatabaseMethods.SafeItem(dr, "EndDateUtc", Date.MinValue)
                            If endDate > Date.MinValue Then importParams.Settings.ForceEndDateUtc = DateTime.SpecifyKind(endDate, DateTimeKind.Utc)

                            Dim dMedia As MyriadDatabaseCore6.MyriadMedia = My.Application.MyriadDatabase.Media
                            ' Uses the same ID lookup as for songs, falling back to the first free
                            ' Jingle ID.
                            If source.ImportUsingExtIdAsMediaId = False Then
                                'find the next available media ID in the source
                                Dim existingExternalRefMedia As Integer = 0
                                Dim externalRef As String = importParams.Settings.ForceExternalReference
                                If externalRef > "" Then existingExternalRefMedia = Await dMedia.FindMediaIdByExternalReferenceAsync(externalRef, False)
                                If existingExternalRefMedia <= 0 Then
                                    existingExternalRefMedia = dMedia.FindFirstAvailableIdByItemType(importParams.Settings.ForceItemType, If(importParams.Settings.ForceIsSweeper, False), False, False)
                                End If
                                If existingExternalRefMedia < 0 Then
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Couldn't resolve a Media ID to import: '{importParams.Settings.ForceItemTitle}' into")
                                    Continue Do
                                End If
                                currentMediaId = existingExternalRefMedia
                            End If

                            ' The same rule applies as for songs: the target item is replaced
                            ' unless its modification time is newer than the source row's.
                            Dim item As MediaItem = dMedia.ReadItem(currentMediaId, False)
                            If item IsNot Nothing AndAlso item.HasLength Then
                                'check if existing item is newer than the item from FortyTwoNet - if so - then DO NOT delete it
                                If item.LastModifiedDateTime Is Nothing OrElse (CType(item.LastModifiedDateTime, Date).ToUniversalTime <= DatabaseMethods.SafeItem(dr, "LastModifiedDateUtc", Date.MaxValue)) Then
                                    'ok, lets delete the previously imported version
                                    Await dMedia.DeleteItemAsync(currentMediaId, Nothing, False)
                                Else
                                    Continue Do
                                End If
                            End If
                            ' A copy with the format's extension is made when absent and deleted
                            ' in Finally.
                            Dim weCreatedExtractedFile As Boolean = False
                            Try
                                If CheckFileExists(newFileExtractedPath) = False Then
                                    'ok, copy the file to the same folder as the rad file
                                    IO.File.Copy(originalFilePath, newFileExtractedPath)
                                    weCreatedExtractedFile = True
                                End If
                                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Importing: '{importParams.Settings.ForceItemTitle}' into {currentMediaId}")
                                Dim importedResult As MyriadMedia.ImportMediaFileResult = Await dMedia.ImportMediaFileAsync(currentMediaId, newFileExtractedPath, importParams, True)
                                If importedResult.Success = False Then
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Import FAILED: '{importParams.Settings.ForceItemTitle}' into {currentMediaId} - Reason: {importedResult.FailureReason}")
                                Else
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Imported '{importParams.Settings.ForceItemTitle}' into {currentMediaId}")
                                    importedCount += 1
                                End If
                            Catch ex As Exception
                                Dim errorMsg As String = ReportError("importing the media item", ex, True)
                                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Import FAILED: '{importParams.Settings.ForceItemTitle}' into {currentMediaId} - Reason: {errorMsg}")
                            Finally
                                If weCreatedExtractedFile = True Then
                                    Try
                                        DFSDelete(newFileExtractedPath)
                                    Catch ex As Exception
                                        'intentionally do nothing, just try to delete the file we extracted (if by some miracle we didn't actually create an extracted file, then DfsDelete will silently let us try to delete a non-existent file)
                                    End Try
                                End If

                            End Try

                        Loop
                    End Using
                End Using
            End Using
            ' Reached after a normal finish or a Cancel, and marks the step successful in both
            ' cases.
            If source.Progress IsNot Nothing Then
                source.Progress.CurrentActionProgress = 100
                source.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
            End If
            Metrics.TrackEvent("ImportJingles", Common6.Metrics.GetPropertiesFromPairsArray("importedCount", importedCount), Nothing)
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Imported {importedCount} 42 Net Jingles")
            Return importedCount
        Catch ex As Exception
            wc.DisableCursorOverride = True
            ReportError("reading the audio  from the FortyTwoNet database", ex, False)
            ___BRDebug.ExitMethod2(DebugMode.Warning, "")
            Return -1
        End Try
    End Function

    Private Async Function ImportCommercialsAsync(params As ImportMediaParams, source As ImportDataSourceInfoFortyTwoNet, parentWindow As Window, importedCount As Integer, wc As WaitCursor) As Task(Of Integer)
        Dim sCurrentProgress As Integer
        Try
            Using connect As SqlClient.SqlConnection = Await source.SqlConnectionSettings.GetDatabaseConnectionAsync(source.DatabaseName, False)
                ' ID is selected twice, once as ExtID, so each commercial's external reference is
                ' its source ID. The INNER JOIN on tblMDAuthor keeps only commercials whose first
                ' author row exists, and all three author titles are read.
                Dim sSql As String = "SELECT 
        dt42Commercials.ID AS ID, 
		dt42Commercials.ID AS ExtID, 
		dt42Commercials.md_00_Title as ItemTitle, 
		tblMDPerformer_1.title AS ArtistName1, dt42Commercials.md_00_Perf1ID as ArtistId1,
		tblMDPerformer_2.title AS ArtistName2, dt42Commercials.md_00_Perf2ID as ArtistId2,
		tblMDPerformer_3.title as ArtistName3, dt42Commercials.md_00_Perf3ID as ArtistId3,
		tblMDAuthor_1.title as AuthorTitle1, dt42Commercials.md_00_Author1 as AuthorId1,
		tblMDAuthor_2.title as AuthorTitle2, dt42Commercials.md_00_Author2 as AuthorId2,
		tblMDAuthor_3.title as AuthorTitle3, dt42Commercials.md_00_Author3 as AuthorId3,
        dt42Commercials.md_00_MSLength as TotalLengthMs, 
		dt42Commercials.md_00_TitleAlt as ItemDescription, 
        dt42Commercials.md_00_Year AS FirstReleaseYear, 
		dt42Commercials.md_00_Publisher, tblMDPublisher_1.Title as PublisherTitle,
		dt42Commercials.md_00_Volume, 
		DateAdd(ss, dt42Commercials.md_00_FirstDay, '1970') as StartDateUtc,
		DateAdd(ss, dt42Commercials.md_00_LastDay, '1970') as EndDateUtc,
		DateAdd(ss, dt42Commercials.md_00_DayOfDeletion, '1970') as DeleteDateUtc,
        DateAdd(ss, dt42Commercials.md_03_DataCreationDate, '1970') as CreatedDateUtc,
		DateAdd(ss, dt42Commercials.md_03_DataModifyDate, '1970') as LastModifiedDateUtc,
        DateAdd(ss, dt42Commercials.md_03_CopyrightExpirationDate, '1970') as CopyrightExpirationDateUtc,
		dt42Commercials.md_03_MFNID,
        dt42Commercials.md_05_Rights, 
		dt42Commercials.md_00_Classification, 
		dt42Commercials.md_00_Format as AudioFormat
						  
FROM  dt42Commercials INNER JOIN
        tblMDAuthor AS tblMDAuthor_1 ON dt42Commercials.md_00_Author1 = tblMDAuthor_1.ID LEFT OUTER JOIN
        tblMDAuthor AS tblMDAuthor_2 ON dt42Commercials.md_00_Author2 = tblMDAuthor_2.ID LEFT OUTER JOIN
        tblMDAuthor AS tblMDAuthor_3 ON dt42Commercials.md_00_Author3 = tblMDAuthor_3.ID LEFT OUTER JOIN
        tblMDPublisher AS tblMDPublisher_1 ON dt42Commercials.md_00_Publisher = tblMDPublisher_1.ID LEFT OUTER JOIN
        tblMDPerformer AS tblMDPerformer_2 ON dt42Commercials.md_00_Perf2ID = tblMDPerformer_2.ID LEFT OUTER JOIN
        tblMDPerformerRole AS tblMDPerformerRole_1 ON dt42Commercials.md_00_PerfRole = tblMDPerformerRole_1.ID LEFT OUTER JOIN
        tblMDPerformer AS tblMDPerformer_3 ON dt42Commercials.md_00_Perf3ID = tblMDPerformer_3.ID LEFT OUTER JOIN
        tblMDPerformer AS tblMDPerformer_1 ON dt42Commercials.md_00_Perf1ID = tblMDPerformer_1.ID"

                ' Commercials ignore ImportUsingExtIdAsMediaId: with ranges on, the bounds always
                ' apply to the source ID.
                If source.ImportUsingDatabaseRanges = True Then
                    sSql &= " WHERE dt42Commercials.ID >=@StartMediaId AND dt42Commercials.ID <=@EndMediaId ORDER BY dt42Commercials.Id "
                Else
                    sSql &= " ORDER BY dt42Commercials.Id"
                End If
                sCurrentProgress = 0
                Using cmd As New SqlClient.SqlCommand(sSql, connect)
                    If source.ImportUsingDatabaseRanges = True Then
                        cmd.Parameters.AddWithValue("@StartMediaId", params.StartMediaID)
                        cmd.Parameters.AddWithValue("@EndMediaId", params.EndMediaID)
                    End If
                    Using dr As SqlClient.SqlDataReader = Await cmd.ExecuteReaderAsync
                        Dim fortyTwoNetPath As String = Nothing
                        Dim copyFilesToMyriad As Boolean = False
                        Do While Await dr.ReadAsync

                            ' Here the source ID only drives progress. The target ID is resolved
                            ' separately into myriadMediaId.
                            Dim currentMediaId As Integer = DatabaseMethods.SafeItem(dr, "Id", 0)
                            Dim newProgress As Double

                            If source.Progress IsNot Nothing Then
                                newProgress = 100 * ((currentMediaId - params.StartMediaID) / (params.EndMediaID - params.StartMediaID + 1))
                                If Math.Round(newProgress) <> sCurrentProgress Then
                                    sCurrentProgress = Math.Round(newProgress)
                                    source.Progress.CurrentActionProgress = sCurrentProgress
                                End If
                            End If

                            Dim importParams As MyriadMedia.ImportMediaFileParams = New MyriadMedia.ImportMediaFileParams
                            ' Example: ID 305 gives R0000305.rad.
                            Dim originalFilePath As String = "R" & DatabaseMethods.SafeItem(dr, "ID", 0).ToString("0000000") & ".rad"
                            If String.IsNullOrWhiteSpace(originalFilePath) Then Continue Do
                            'create a full path for the filename
                            If fortyTwoNetPath > "" Then originalFilePath = IO.Path.Combine(fortyTwoNetPath, IO.Path.GetFileName(originalFilePath))

                            Dim audioFileFormat As AudioFormat.FormatTypeEnum = AudioFormat.FormatTypeEnum.rad
                            Dim audioStr As String = DatabaseMethods.SafeItem(dr, "AudioFormat", "")
                            If audioStr > "" AndAlso audioStr.IndexOf("mp3", StringComparison.InvariantCultureIgnoreCase) >= 0 Then audioFileFormat = AudioFormat.FormatTypeEnum.mp3
                            Dim newFileExtractedPath As String = IO.Path.ChangeExtension(originalFilePath, MultimediaMethods.GetAudioFileExtension(audioFileFormat))
                            Dim fileExists As Boolean = False
                            If CheckFileExists(originalFilePath) Then
                                fileExists = True
                            ElseIf CheckFileExists(newFileExtractedPath) = True Then
                                fileExists = True
                            End If
                            If fileExists = False Then
                                Dim msg As String
                                'if user doesn't need to skip non existent audio, then ask them
                                msg = $"cannot find file '{originalFilePath}'"
                                ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                ' The missing-file dialogs behave as in the song step, with their
                                ' own folder and skip flag for commercials.
                                If fortyTwoNetPath > "" Then
                                    'We think we have changed the path to check for audio.  if we already User selected No to skip, files, then just get the file, else ask if need to skip 
                                    If copyFilesToMyriad = True Then Continue Do
                                    Select Case MessageBox.Show($"Do you want the Upgrade tool to skip any files it can't find and just import those that are available in: 

    '{fortyTwoNetPath}", GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                                        Case MessageBoxResult.Yes
                                            copyFilesToMyriad = True
                                            Continue Do
                                        Case MessageBoxResult.Cancel
                                            msg = "user cancelled skipping missing files"
                                            ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                            Exit Do
                                        Case MessageBoxResult.No
                                            copyFilesToMyriad = False
                                            Continue Do
                                        Case Else
                                            Continue Do
                                    End Select
                                End If
                                'we are not in the process of changing the path to search for items - so ask what we should do
                                Dim userSelection As MessageBoxResult = MessageBox.Show(String.Format($"The file '{originalFilePath}' could not be found, do you want to check a different folder?"), GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes)
                                Select Case userSelection
                                    Case MessageBoxResult.No
                                        'OK, just skip - leave the "not found" path in the database
                                        Continue Do
                                    Case MessageBoxResult.Cancel
                                        'OK, stop here.
                                        msg = "user cancelled audio path change question"
                                        ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                        Exit Do
                                    Case Else
                                        'show a folder browser for the new path
                                        Dim newFortyTwoNetPath As String = GaldeLio.Common6.UI.BrowseForFolder.ShowDialog(parentWindow, "Where are the audio files located?", IO.Path.GetDirectoryName(originalFilePath))
                                        If String.IsNullOrWhiteSpace(newFortyTwoNetPath) Then
                                            'if no path was selected, then assume they want to cancel the whole process
                                            msg = "user cancelled audio path browser"
                                            ___BRDebug.Append(msg, DebugMode.Warning, DebugIndent.Indented)
                                            Exit Do
                                        End If
                                        fortyTwoNetPath = newFortyTwoNetPath
                                        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Changed audio search folder to : '{fortyTwoNetPath}'")
                                        originalFilePath = IO.Path.Combine(newFortyTwoNetPath, IO.Path.GetFileName(originalFilePath))
                                        newFileExtractedPath = IO.Path.ChangeExtension(originalFilePath, MultimediaMethods.GetAudioFileExtension(audioFileFormat))
                                        If CheckFileExists(originalFilePath) = False AndAlso CheckFileExists(newFileExtractedPath) = False Then
                                            MessageBox.Show($"The audio file '{IO.Path.GetFileName(originalFilePath)}'could not be found in '{newFortyTwoNetPath}'", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                            Continue Do
                                        End If
                                End Select

                            End If
                            ' The extro starts at the full length and is reduced by ExtroOffsetMs
                            ' when that value is positive.
                            Dim extro As Integer = DatabaseMethods.SafeItem(dr, "TotalLengthMs", 0) 'Deliberate untrimmed intro, extro - doesn't take start/end time into account

                            importParams.Settings.ForceItemTitle = DatabaseMethods.SafeItem(dr, "ItemTitle", "")
                            For number As Integer = 1 To 3
                                Dim performer As String = DatabaseMethods.SafeItem(dr, $"ArtistName{number}", "")
                                Dim performerId As Double = DatabaseMethods.SafeItem(dr, $"ArtistId{number}", "")
                                If performerId > 0 AndAlso String.IsNullOrWhiteSpace(performer) = False Then
                                    If importParams.Settings.ForceArtistNames Is Nothing Then importParams.Settings.ForceArtistNames = New List(Of String)
                                    importParams.Settings.ForceArtistNames.Add(performer)
                                End If
                            Next
                            importParams.Settings.ForceItemDescription = DatabaseMethods.SafeItem(dr, "ItemDescription", "")
                            importParams.Settings.ForceCopyrightTitle = DatabaseMethods.SafeItem(dr, "AuthorTitle1", "")
                            importParams.Settings.ForceFirstReleaseYear = DatabaseMethods.SafeItem(dr, "FirstReleaseYear", 0)
                            ' Because ExtID is the ID column, this is always set when the ID is
                            ' not NULL. The lookup below therefore finds a commercial imported on
                            ' an earlier run.
                            Dim strExtId As String = DatabaseMethods.SafeItem(dr, "ExtId", CType(Nothing, String)) 'this is a text value, but seems to be a number
                            If String.IsNullOrWhiteSpace(strExtId) = False Then importParams.Settings.ForceExternalReference = strExtId

                            Dim tmpInt As Integer = DatabaseMethods.SafeItem(dr, "IntroEndMs", -1)
                            If tmpInt > 0 Then importParams.Settings.ForceIntroEnd = TimeSpan.FromMilliseconds(tmpInt)
                            'OK, calculate the extro, now we have the intro value - then we can adjust it using the extro offset value
                            Dim extroOffset As Integer = DatabaseMethods.SafeItem(dr, "ExtroOffsetMs", -1)
                            If extroOffset > 0 Then extro -= extroOffset
                            importParams.Settings.ForceExtro = TimeSpan.FromMilliseconds(extro)

                            importParams.Settings.ForceItemType = MediaItemTypes.Commercial
                            Dim startDate As Date = DatabaseMethods.SafeItem(dr, "StartDateUtc", Date.MinValue)
                            If startDate > Date.MinValue Then importParams.Settings.ForceStartDateUtc = DateTime.SpecifyKind(startDate, DateTimeKind.Utc)
                            Dim endDate As Date = DatabaseMethods.SafeItem(dr, "EndDateUtc", Date.MinValue)
                            If endDate > Date.MinValue Then importParams.Settings.ForceEndDateUtc = DateTime.SpecifyKind(endDate, DateTimeKind.Utc)

                            Dim dMedia As MyriadDatabaseCore6.MyriadMedia = My.Application.MyriadDatabase.Media
                            'find the media ID to import into
                            Dim existingExternalRefMedia As Integer = 0
                            Dim externalRef As String = importParams.Settings.ForceExternalReference
                            If externalRef > "" Then existingExternalRefMedia = Await dMedia.FindMediaIdByExternalReferenceAsync(externalRef, False)
                            If existingExternalRefMedia <= 0 Then
                                existingExternalRefMedia = dMedia.FindFirstAvailableIdByItemType(importParams.Settings.ForceItemType, If(importParams.Settings.ForceIsSweeper, False), False, False)
                            End If
                            Dim myriadMediaId As Integer = existingExternalRefMedia
                            ' When no ID can be resolved, the row is logged and skipped.
                            If myriadMediaId < 0 Then
                                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Couldn't find a suitable Media ID to import into: '{importParams.Settings.ForceItemTitle}' into")
                                Continue Do
                            End If

                            ' The same replacement rule as for songs is applied to myriadMediaId.
                            Dim item As MediaItem = dMedia.ReadItem(myriadMediaId, False)
                            If item IsNot Nothing AndAlso item.HasLength Then
                                'check if existing item is newer than the item from FortyTwoNet - if so - then DO NOT delete it
                                If item.LastModifiedDateTime Is Nothing OrElse (CType(item.LastModifiedDateTime, Date).ToUniversalTime <= DatabaseMethods.SafeItem(dr, "LastModifiedDateUtc", Date.MaxValue)) Then
                                    'ok, lets delete the previously imported version
                                    Await dMedia.DeleteItemAsync(myriadMediaId, Nothing, False)
                                Else
                                    Continue Do
                                End If
                            End If
                            ' A copy with the format's extension is made when absent and deleted
                            ' in Finally.
                            Dim weCreatedExtractedFile As Boolean = False
                            Try
                                If CheckFileExists(newFileExtractedPath) = False Then
                                    'ok, copy the file to the same folder as the rad file
                                    IO.File.Copy(originalFilePath, newFileExtractedPath)
                                    weCreatedExtractedFile = True
                                End If
                                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Importing: '{importParams.Settings.ForceItemTitle}' into {myriadMediaId}")
                                Dim importedResult As MyriadMedia.ImportMediaFileResult = Await dMedia.ImportMediaFileAsync(myriadMediaId, newFileExtractedPath, importParams, True)
                                If importedResult.Success = False Then
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Import FAILED: '{importParams.Settings.ForceItemTitle}' into {myriadMediaId} - Reason: {importedResult.FailureReason}")
                                Else
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Imported '{importParams.Settings.ForceItemTitle}' into {myriadMediaId}")
                                    importedCount += 1
                                End If
                            Catch ex As Exception
                                Dim errorMsg As String = ReportError("importing the media item", ex, True)
                                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Import FAILED: '{importParams.Settings.ForceItemTitle}' into {myriadMediaId} - Reason: {errorMsg}")
                            Finally
                                If weCreatedExtractedFile = True Then
                                    Try
                                        DFSDelete(newFileExtractedPath)
                                    Catch ex As Exception
                                        'intentionally do nothing, just try to delete the file we extracted (if by some miracle we didn't actually create an extracted file, then DfsDelete will silently let us try to delete a non-existent file)
                                    End Try
                                End If

                            End Try

                        Loop
                    End Using
                End Using
            End Using
            ' Reached after a normal finish or a Cancel, and marks the step successful in both
            ' cases.
            If source.Progress IsNot Nothing Then
                source.Progress.CurrentActionProgress = 100
                source.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
            End If
            Metrics.TrackEvent("ImportCommercials", Common6.Metrics.GetPropertiesFromPairsArray("importedCount", importedCount), Nothing)
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application, "FortyTwoNetImport", $"Imported {importedCount} 42 Net Commercials")
            Return importedCount
        Catch ex As Exception
            wc.DisableCursorOverride = True
            ReportError("reading the audio  from the FortyTwoNet database", ex, False)
            ___BRDebug.ExitMethod2(DebugMode.Warning, "")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Values match the Windows CreateSymbolicLink flags: 0 for a file link and 1 for a directory
    ''' link.
    ''' </summary>
    Public Enum SymbolicLink
        File = 0
        Directory = 1
    End Enum

    ''' <summary>
    ''' Declares the Windows CreateSymbolicLink function from kernel32. It returns False on failure,
    ''' and because SetLastError is on, the cause can be read afterwards through
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateSymbolicLink", SetLastError:=True)>
    Public Shared Function CreateSymbolicLink(lpSymlinkFileName As String, lpTargetFileName As String, dwFlags As SymbolicLink) As Boolean
    End Function

End Class
