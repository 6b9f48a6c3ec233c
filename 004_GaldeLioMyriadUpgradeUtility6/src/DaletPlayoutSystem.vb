' Imports audio titles from a source playout database into the media library held by
' My.Application.MyriadDatabase; the source is reached through either SQL Server or SQL Anywhere.
' PromptForDataSourceAsync runs first: it collects connection details, stores them in My.Settings,
' offers to raise the library's maximum media ID to cover the source's highest title ID, and
' returns an ImportDataSourceInfoDalet. ImportMediaItemsAsync passes that object to
' ImportTitlesAsync. ImportTitlesAsync builds a query for the chosen database, reads one row per
' audio title, finds each row's sound file, maps the columns onto import settings and imports the
' file under the same numeric ID. A replacement audio folder and a skip-missing-files choice last
' for the whole run as locals, and cancellation is shared with the progress display through a
' CancellationTokenSource.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports System.Data.Common
Imports Sap.Data.SQLAnywhere
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Data.SqlClient
Imports HelperWpf
Imports System.Xml.Linq
Imports System.Reflection
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.AttributeValues

Public Class DaletPlayoutSystem
    Inherits SourcePlayoutSystemBase

    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled, when the user cancels the maximum-ID question,
    ''' or when the source cannot be opened or read. Otherwise it returns an
    ''' ImportDataSourceInfoDalet with only the source type, connection details and database name
    ''' filled in. Callers must treat Nothing as "stop", because later import steps cast the
    ''' returned object back to ImportDataSourceInfoDalet.
    ''' </summary>
    Public Overrides Async Function PromptForDataSourceAsync(parentWindow As Window, silentMode As Boolean) As Task(Of ImportDataSourceInfoBase)
        ___BRDebug.EnterMethod2(DebugMode.Standard, "")
        ' The dialog is prefilled from My.Settings, so the previous session's choices reappear,
        ' and whatever the user confirms is written back before any connection is tried.
        Dim selectSourceWin = New SelectDaletSourceType With {.Owner = parentWindow}
        selectSourceWin.DaletSourceType = My.Settings.DaletSourceType
        selectSourceWin.MsSqlConnectionSettings = New SqlConnectionSettings(My.Settings.DaletMsSqlConnectionString)
        selectSourceWin.MsSqlDatabaseName = My.Settings.DaletMsSqlDatabaseName
        selectSourceWin.SqlAnywhereConnectionString = My.Settings.DaletSqlAnywhereConnectionString
        If selectSourceWin.ShowDialog = False Then
            ___BRDebug.ExitMethod2(DebugMode.Standard, "User Cancelled")
            Return Nothing
        End If
        My.Settings.DaletSourceType = selectSourceWin.DaletSourceType
        My.Settings.DaletMsSqlConnectionString = selectSourceWin.MsSqlConnectionSettings.ConnectionString
        My.Settings.DaletMsSqlDatabaseName = selectSourceWin.MsSqlDatabaseName
        My.Settings.DaletSqlAnywhereConnectionString = selectSourceWin.SqlAnywhereConnectionString
        ' A failure to save the settings is swallowed, so the import still proceeds with the
        ' in-memory values for this session.
        Try
            My.Settings.Save()
        Catch ex As Exception

        End Try

        Dim dsiDalet As ImportDataSourceInfoDalet = New ImportDataSourceInfoDalet With {.SourceType = My.Settings.DaletSourceType, .SqlAnywhereConnectionString = My.Settings.DaletSqlAnywhereConnectionString, .MsSqlConnectionSettings = selectSourceWin.MsSqlConnectionSettings}
        ' SQL Server takes the database name typed in the dialog, while SQL Anywhere takes the one
        ' the dialog reports for its connection string. Caption later shows this value.
        dsiDalet.DatabaseName = If(My.Settings.DaletSourceType = DaletSourceTypeEnum.MsSqlServer, selectSourceWin.MsSqlDatabaseName, selectSourceWin.SqlAnywhereDatabaseName)

        'read the max dalet ID number from the db and if it's higher than that defined in the Mediawall Db then bump it up
        Select Case dsiDalet.SourceType
            Case DaletSourceTypeEnum.MsSqlServer
                Try
                    ' The maximum-ID check below exists because ImportTitlesAsync imports each
                    ' title under its own source title ID. Any source ID above MaxMediaId would
                    ' have no valid slot in the library.
                    Using connection = Await dsiDalet.MsSqlConnectionSettings.GetDatabaseConnectionAsync(dsiDalet.DatabaseName, False)
                        Try
                            ' TOP 1 with a descending sort on title_id yields the single highest
                            ' ID. ExecuteScalarAsync returns an Object, which is converted to
                            ' Integer on assignment.
                            Using command As DbCommand = New SqlCommand("SELECT TOP 1 title_id FROM [titles] order by title_id desc", connection)
                                Dim maxDaletID As Integer = Await command.ExecuteScalarAsync
                                ' An empty titles table gives Nothing from ExecuteScalarAsync,
                                ' which converts to 0, so the 0 test skips the prompt when there
                                ' are no titles. The prompt also is not shown when the highest ID
                                ' already fits under the current limit.
                                If maxDaletID <> 0 AndAlso maxDaletID > My.Application.MyriadDatabase.MaxMediaId Then
                                    ' Takes the next whole 100000 above the ID and subtracts one, so
                                    ' the new limit ends in 99999. For example, a highest title ID of
                                    ' 123456 gives floor(1.23456) + 1 = 2, and 2 * 100000 - 1 =
                                    ' 199999.
                                    Dim newMediaId As Integer = CInt((Math.Floor(maxDaletID / 100000) + 1) * 100000 - 1)
                                    Dim result = HelperWpf.TopMostMessageBox.Show(String.Format("The highest Dalet title ID number is {0} which is higher than the maximum Myriad Media ID. Do you want your maximum Mediawall ID increasing to {1} to allow all Dalet items to be imported?" & vbNewLine + vbNewLine + "You will need to restart all other Myriad applications to recognise the new higher limit.", maxDaletID, newMediaId), ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                                    ' Yes stores the new limit in the database settings and writes
                                    ' them at once. Cancel abandons the whole source selection. No
                                    ' (Case Else) keeps the old limit, and the selection still
                                    ' succeeds.
                                    Select Case result
                                        Case MessageBoxResult.Cancel
                                            Return Nothing
                                        Case MessageBoxResult.Yes
                                            My.Application.MyriadDatabase.DatabaseSettings.Media.MaxMediaId = newMediaId
                                            Await DbCoreShared.WriteDatabaseSettingsAsync(My.Application.MyriadDatabase, My.Application.MyriadDatabase.DatabaseSettings)
                                        Case Else
                                            'leave the setting as it was
                                    End Select
                                End If
                            End Using
                            ' The connection is closed explicitly inside the Using. The Using
                            ' still disposes it if a Return or an exception leaves early.
                            connection.Close()
                        Catch SqlEx As SqlException
                            ' SqlException is caught before the general Exception, so server
                            ' errors are reported with a SQL Server specific description. Both
                            ' paths return Nothing.
                            ___BRDebug.ReportError("reading data from the Microsoft SQL Server", SqlEx, silentMode, True)
                            Return Nothing
                        Catch ex As Exception
                            ___BRDebug.ReportError("reading the data from the server", ex, silentMode, True)
                            Return Nothing
                        End Try
                    End Using
                Catch ex As Exception
                    ' This outer handler catches failures from obtaining or opening the connection
                    ' itself, which happen outside the inner Try.
                    ___BRDebug.ReportError("connecting to the Microsoft SQL Server  instance", ex, silentMode, False)
                    Return Nothing
                End Try
            Case DaletSourceTypeEnum.SqlAnywhere
                Try
                    ' The SQL Anywhere branch mirrors the SQL Server one. It uses the raw
                    ' connection string and opens the connection synchronously before running the
                    ' query.
                    Using connection As New SAConnection(dsiDalet.SqlAnywhereConnectionString)
                        Try
                            connection.Open()

                            ' SQL Anywhere writes TOP 1 as "first", and the titles table is
                            ' qualified with the dalet_group owner. Otherwise the query matches
                            ' the SQL Server one.
                            Using command As DbCommand = New SACommand("SELECT first title_id FROM [dalet_group].[titles] order by title_id desc", connection)
                                Dim maxDaletID As Integer = Await command.ExecuteScalarAsync
                                If maxDaletID <> 0 AndAlso maxDaletID > My.Application.MyriadDatabase.MaxMediaId Then
                                    ' Same rounding as the SQL Server branch, so a highest ID of
                                    ' 250001 gives (2 + 1) * 100000 - 1 = 299999.
                                    Dim newMediaId As Integer = CInt((Math.Floor(maxDaletID / 100000) + 1) * 100000 - 1)
                                    Dim result = HelperWpf.TopMostMessageBox.Show(String.Format("The highest Dalet title ID number is {0} which is higher than the maximum Myriad Media ID. Do you want your maximum Mediawall ID increasing to {1} to allow all Dalet items to be imported?" & vbNewLine + vbNewLine + "You will need to restart all other Myriad applications to recognise the new higher limit.", maxDaletID, newMediaId), ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                                    Select Case result
                                        Case MessageBoxResult.Cancel
                                            Return Nothing
                                        Case MessageBoxResult.Yes
                                            My.Application.MyriadDatabase.DatabaseSettings.Media.MaxMediaId = newMediaId
                                            Await DbCoreShared.WriteDatabaseSettingsAsync(My.Application.MyriadDatabase, My.Application.MyriadDatabase.DatabaseSettings)
                                        Case Else
                                            'leave the setting as it was
                                    End Select
                                End If
                            End Using
                            connection.Close()
                        Catch SqlAEx As SAException
                            ___BRDebug.ReportError("reading data from SQL Anywhere", SqlAEx, silentMode, True)
                            Return Nothing
                        Catch ex As Exception
                            ___BRDebug.ReportError("reading the data from the server", ex, silentMode, True)
                            Return Nothing
                        End Try
                    End Using
                Catch ex As Exception
                    ___BRDebug.ReportError("connecting to the SQLAnywhere instance", ex, silentMode, False)
                    Return Nothing
                End Try
        End Select
        ___BRDebug.ExitMethod2(DebugMode.Standard, "")
        ' Reached only when no dialog or database step cancelled or failed, so a non-Nothing
        ' result always carries a source that was reachable at selection time.
        Return dsiDalet
    End Function

    ''' <summary>
    ''' Builds the SQL Anywhere row query: one row per title with title_type_id 1. All joins are
    ''' LEFT OUTER, so a title with no mix, class, comment, reference or sound file still appears,
    ''' with Nothing in those columns. The class join keeps only the primary class, and the comment
    ''' and reference joins keep only the rows with ID 1, so each title yields at most one row. The
    ''' list() subquery folds all of a title's artist names into one pipe-separated column, which
    ''' ImportTitlesAsync splits on "|".
    ''' </summary>
    Private Function GetSqlAnywhereQueryString(startMediaId As Integer, endMediaId As Integer) As String
        Dim strSql = "SELECT [titles].[title_id] as Id
        ,[titles].[title_type_id]
        ,[title_types].[name] as DaletItemType
        ,[title] as ItemTitle
,(
Select list(artist.[name],'|')
FROM [dalet_group].[title_artist]
LEFT OUTER JOIN [dalet_group].[artist] ON title_artist.[artist_id]= [artist].[artist_id]
WHERE title_artist.title_id=[titles].[title_id] 
      ) as Artists
        ,[classes].[full_name] as ItemDescription
        ,[interpret]
        ,[author]
        ,[duration] as TotalLengthMs
        ,[titles].[last_modif_time] as LastModifiedUtc
        ,[record_date] as CreatedUtc
        ,[start_date] as StartDateUtc
        ,[end_date] as EndDateUtc
        ,[kill_date] as DeleteDateUtc
        ,[audio_duration]
        ,[use_manual_duration]
        ,[titles].[soundfile_id]
        ,[soundfile_units].[path] as AudioPath
        ,[soundfiles].[soundfile_name] as AudioFilename
        ,[year]
        ,[is_rotational_cart]
        ,[last_words]
        ,[is_opener]
        ,[beats_pm]
        ,[album_disp_name] as AlbumTitle
        ,[titles_mix].[begin_offset] as MediaStartMs
        ,[titles_mix].[end_offset] as MediaEndMs
        ,[titles_mix].[intro1] as IntroEndMs
        ,[titles_mix].[intro2]
        ,[titles_mix].[outro]
        ,[titles_mix].[fade_in]
        ,[titles_mix].[fade_out]
        ,[titles_mix].[crossfade] as ExtroMs
        ,[titles_mix].[is_endless_loop]
        ,[titles_references].reference_text as ExtId
        ,[titles_comments].title_comment as Notes
    FROM            dalet_group.[titles] 
	LEFT OUTER JOIN dalet_group.[titles_mix]         ON titles.title_id= [titles_mix].title_id
	LEFT OUTER JOIN dalet_group.[titles_in_class]    ON titles.title_id= [titles_in_class].title_id AND [titles_in_class].is_primary_class=1
	LEFT OUTER JOIN dalet_group.[classes]            ON classes.class_id= [titles_in_class].class_id 
	LEFT OUTER JOIN dalet_group.[titles_comments]    ON titles.title_id= [titles_comments].title_id AND [titles_comments].comment_id=1
    LEFT OUTER JOIN dalet_group.[titles_references]  ON titles.title_id= titles_references.title_id AND [titles_references].reference_id=1
    LEFT OUTER JOIN dalet_group.[soundfiles]         ON titles.soundfile_id = soundfiles.soundfile_id 
    LEFT OUTER JOIN dalet_group.[soundfile_units]    ON soundfiles.soundfile_unit_id  = soundfile_units.soundfile_unit_id
    LEFT OUTER JOIN dalet_group.[title_types]        ON titles.title_type_id = title_types.[title_type_id] 

WHERE titles.title_type_id=1"

        ' A range filter is added only when both bounds are positive, and it is inclusive at both
        ' ends. For example, 1000 and 1999 add "AND (titles.title_id>=1000 AND
        ' titles.title_id<=1999)". A 0 in either bound means every audio title is read.
        If startMediaId > 0 AndAlso endMediaId > 0 Then
            strSql += String.Format(" AND (titles.title_id>={0} AND titles.title_id<={1})", startMediaId, endMediaId)
        End If

        ' Rows come back in ascending title ID order, so the range-based progress percent in
        ' ImportTitlesAsync rises steadily as rows are read.
        strSql += " ORDER BY titles.title_id"
        Return strSql
    End Function

    ''' <summary>
    ''' Builds the SQL Server row query. Instead of the pipe list used for SQL Anywhere, artists and
    ''' sound files come back as XML text columns. AllArtists has the form
    ''' &lt;artists&gt;&lt;a&gt;&lt;n&gt;name&lt;/n&gt;&lt;/a&gt;...&lt;/artists&gt;. The files
    ''' column has the form &lt;files&gt;&lt;f&gt;&lt;n&gt;file name&lt;/n&gt;&lt;t&gt;media
    ''' type&lt;/t&gt;&lt;p&gt;folder&lt;/p&gt;&lt;/f&gt;...&lt;/files&gt; and holds only formats
    ''' whose MediaTypeId is 1 or 2. Creation and modification times come from CreatedModifiedItems
    ''' rather than the titles table.
    ''' </summary>
    Private Function GetMsSqlQueryString(startMediaId As Integer, endMediaId As Integer) As String
        Dim strSql = "SELECT [titles].[title_id] as Id
        ,[titles].[title_type_id]
        ,[title] as ItemTitle
,(SELECT  artist.[name] as n
  FROM title_artist 
  INNER JOIN artist ON artist.artist_id = title_artist.artist_id
  WHERE title_id = titles.title_id
  FOR XML PATH('a'),ROOT ('artists')
) AS AllArtists 
,(SELECT  [soundfiles].[soundfile_name] as n,[MediaFormats].[MediaTypeId] as t,[soundfile_units].[path] as p
  FROM Title_Files 
  INNER JOIN soundfiles ON soundfiles.soundfile_id = Title_Files.Soundfile_id
  INNER JOIN soundfile_units ON soundfile_units.soundfile_unit_id = soundfiles.soundfile_unit_id
  INNER JOIN MediaFormats ON MediaFormats.FormatId = soundfiles.FormatId
  WHERE Title_Files.title_id = titles.title_id AND (MediaFormats.MediaTypeId=2 or MediaFormats.MediaTypeId=1)
  FOR XML PATH('f'),ROOT ('files')
) AS files 
        ,[classes].[full_name] as ItemDescription
        ,[interpret]
        ,[author]
        ,[duration] as TotalLengthMs
        ,CreatedModifiedItems.CreatedAt as CreatedUtc
        ,CreatedModifiedItems.ModifiedAt as LastModifiedUtc
        ,[start_date] as StartDateUtc
        ,[end_date] as EndDateUtc
        ,[kill_date] as DeleteDateUtc
        ,[year]
        ,[last_words] as OutCue
        ,[album_disp_name] as AlbumTitle
        ,[titles_mix].[begin_offset] as MediaStartMs
        ,[titles_mix].[end_offset] as MediaEndMs
        ,[titles_mix].[intro1] as IntroEndMs
        ,[titles_mix].[intro2]
        ,[titles_mix].[outro]
        ,[titles_mix].[fade_in]
        ,[titles_mix].[fade_out]
        ,[titles_mix].[crossfade] as ExtroMs
        ,[titles_references].reference_text as ExtId
        ,[titles_comments].title_comment as Notes
    FROM            [titles] 
	LEFT OUTER JOIN [CreatedModifiedItems] ON titles.title_id = CreatedModifiedItems.Item_id
	LEFT OUTER JOIN [titles_in_class]      ON titles.title_id= [titles_in_class].title_id AND [titles_in_class].is_primary_class=1
	LEFT OUTER JOIN [classes]              ON classes.class_id= [titles_in_class].class_id 
	LEFT OUTER JOIN [titles_mix]           ON titles.title_id= [titles_mix].title_id
	LEFT OUTER JOIN [titles_comments]      ON titles.title_id= [titles_comments].title_id AND [titles_comments].comment_id=1
    LEFT OUTER JOIN [titles_references]    ON titles.title_id= titles_references.title_id AND [titles_references].reference_id=1
WHERE titles.title_type_id=1"

        ' Same inclusive range rule as the SQL Anywhere query. No ORDER BY is appended here, so
        ' the row order is left to the server.
        If startMediaId > 0 AndAlso endMediaId > 0 Then
            strSql += String.Format(" AND (titles.title_id>={0} AND titles.title_id<={1})", startMediaId, endMediaId)
        End If

        Return strSql
    End Function

    ''' <summary>
    ''' Attribute names are not imported for this source. The method awaits a completed task so it
    ''' stays a valid async override, and it returns True so the caller treats the step as
    ''' succeeded.
    ''' </summary>
    Public Overrides Async Function ImportAttributeNamesAsync(parentWindow As Window, sourceBase As ImportDataSourceInfoBase) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Standard, "")
        Await Task.CompletedTask
        ___BRDebug.ExitMethod2(DebugMode.Standard, "")
        Return True
    End Function

    ''' <summary>
    ''' Returns -1 when params is Nothing or when sourceBase is not an ImportDataSourceInfoDalet.
    ''' The missing-params case also tells the user. Otherwise it returns whatever ImportTitlesAsync
    ''' returns.
    ''' </summary>
    Public Overrides Async Function ImportMediaItemsAsync(parentWindow As Window, sourceBase As ImportDataSourceInfoBase, params As ImportMediaParams, silentMode As Boolean) As Task(Of Integer)
        ___BRDebug.EnterMethod2(DebugMode.Standard, "")
        If params Is Nothing Then
            HelperWpf.TopMostMessageBox.Show("No import Parameters were supplied to the Import Media system", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ___BRDebug.ExitMethod2(DebugMode.Standard, "No params supplied")
            Return -1
        End If
        If TypeOf sourceBase IsNot ImportDataSourceInfoDalet Then
            ___BRDebug.ExitMethod2(DebugMode.Standard, "Invalid DataSource Object")
            Return -1
        End If
        Dim ds As ImportDataSourceInfoDalet = CType(sourceBase, ImportDataSourceInfoDalet)
        ds.Progress?.AddAction("Importing data")

        ' The WaitCursor stays active for the whole import and is disposed when the Using ends,
        ' including on the Return inside it.
        Using waiter As New WaitCursor
            ' The running count starts at 0. ImportTitlesAsync adds one per successful import and
            ' returns the total, or -1 when it fails or is cancelled before anything was imported.
            Dim importedCount As Integer = Await ImportTitlesAsync(params, ds, parentWindow, 0, waiter)
            Return importedCount
        End Using
    End Function

    ''' <summary>
    ''' Walks the source rows once and imports each title's audio file under its source ID. The
    ''' importedCount parameter is the starting value of the count it returns. The
    ''' CancellationTokenSource is handed to the progress object so the progress display can cancel.
    ''' The token reaches both ExecuteReaderAsync and ReadAsync, and it is checked again after each
    ''' item.
    ''' </summary>
    Private Async Function ImportTitlesAsync(params As ImportMediaParams, source As ImportDataSourceInfoDalet, parentWindow As Window, importedCount As Integer, wc As WaitCursor) As Task(Of Integer)
        ___BRDebug.EnterMethod2(DebugMode.Standard, "")
        Dim cts As CancellationTokenSource
        cts = New CancellationTokenSource
        If source?.Progress IsNot Nothing Then
            source.Progress.CancellationTokenSource = cts
        End If
        Try
            ' The connection type follows SourceType: SQL Server connections come from the stored
            ' SqlConnectionSettings, and SQL Anywhere connections are built from the raw
            ' connection string.
            Using connection As DbConnection = If(source.SourceType = DaletSourceTypeEnum.MsSqlServer, source.MsSqlConnectionSettings.GetDatabaseConnection(source.DatabaseName, False), New SAConnection(source.SqlAnywhereConnectionString))
                ' The connection is opened only when it comes back closed. Calling Open on a
                ' connection that GetDatabaseConnection has already opened would throw.
                If connection.State = ConnectionState.Closed Then
                    connection.Open()
                End If

                Dim startMediaID = 0
                Dim endMediaID = 0
                ' ImportAllDaletAudioTitles leaves both bounds at 0, which makes the query
                ' builders skip the ID filter. Otherwise the range comes from params.
                If Not source.ImportAllDaletAudioTitles Then
                    startMediaID = params.StartMediaID
                    endMediaID = params.EndMediaID
                End If

                'read the playlist entries from the table
                Dim strSql As String
                Select Case source.SourceType
                    Case DaletSourceTypeEnum.MsSqlServer
                        strSql = GetMsSqlQueryString(startMediaID, endMediaID)
                    Case DaletSourceTypeEnum.SqlAnywhere
                        strSql = GetSqlAnywhereQueryString(startMediaID, endMediaID)
                    Case Else
                        ___BRDebug.ExitMethod2(DebugMode.Standard, "Invalid Source Type")
                        Return -1
                End Select
                ' Holds the last percent pushed to the progress display, so the display is updated
                ' only when the rounded value changes rather than on every row.
                Dim lastPercent As Integer = 0

                Using command As DbCommand = If(source.SourceType = DaletSourceTypeEnum.MsSqlServer, New System.Data.SqlClient.SqlCommand(strSql, connection), New SACommand(strSql, connection))
                    Using reader As DbDataReader = Await command.ExecuteReaderAsync(cts.Token)
                        ' daletLibraryFolder and SkipMissingFiles live for the whole read loop.
                        ' Once the user picks a replacement audio folder, every later row looks
                        ' for its file there by name, ahead of the source paths.
                        Dim daletLibraryFolder As String = Nothing
                        Dim SkipMissingFiles As Boolean = False
                        While Await reader.ReadAsync(cts.Token)
                            ' A row whose Id column is null or missing gets ID 0.
                            Dim daletId As Integer = DatabaseMethods.SafeItem(Of Integer)(reader, "Id", 0)
                            If source.Progress IsNot Nothing Then
                                If startMediaID > 0 AndAlso endMediaID > 0 Then
                                    ' Progress is estimated from where the current ID sits in the
                                    ' requested range, not from a row count. For example, with the
                                    ' range 1000 to 1999 and ID 1500, 100 * (500 / 1000) = 50.
                                    ' Without a range no percent is shown, only the yield below.
                                    Dim percent = 100 * (CDbl(daletId - startMediaID) / CDbl(endMediaID - startMediaID + 1))
                                    If Math.Round(percent) <> lastPercent Then
                                        lastPercent = CInt(percent)
                                        source.Progress.CurrentActionProgress = lastPercent
                                    End If
                                End If
                                ' Yielding once per row gives the UI a chance to repaint and to
                                ' deliver a cancel click between rows.
                                Await Task.Yield
                            End If

                            ' A fresh parameter object is built for every row, so settings forced
                            ' for one title never carry over to the next.
                            Dim mediaImportFileParams As New MyriadMedia.ImportMediaFileParams(MyriadMedia.ImportMediaFileParams.ImportFlags.None) With {.SkipAdjacentMetadataFilesCheck = True}
                            Dim targetFile As String = ""
                            Dim allFilesOK As Boolean = False


                            Dim soundFileName As String = ""
                            If source.SourceType = DaletSourceTypeEnum.MsSqlServer Then
                                ' IsHeaderOnlyImport is set on the import parameters here, inside
                                ' the SQL Server branch only.
                                If source.ImportAsHeadersOnly Then
                                    mediaImportFileParams.IsHeaderOnlyImport = True
                                End If

                                Dim soundFiles As String = DatabaseMethods.SafeItem(reader, "files", "")
                                ' The files column is XML produced by the FOR XML subquery. A null
                                ' or empty value skips the parsing, leaving soundFileName empty.
                                If soundFiles > "" Then
                                    Dim xmlSoundFiles As XElement = XElement.Parse(soundFiles)
                                    Dim files As New List(Of String)
                                    ' Each <f> element becomes one candidate path. A chosen
                                    ' replacement folder takes priority, then the source folder
                                    ' when UseDaletSoundPaths is set. Otherwise only the bare file
                                    ' name is kept, to be found in the library's own folder.
                                    For Each file As XElement In xmlSoundFiles...<f>

                                        Try
                                            Dim p As String = file.<p>.Value
                                            Dim n As String = file.<n>.Value
                                            If daletLibraryFolder > "" Then
                                                files.Add(IO.Path.Combine(daletLibraryFolder, n))
                                            Else
                                                If source.UseDaletSoundPaths Then
                                                    files.Add(IO.Path.Combine(p, n))
                                                Else
                                                    files.Add(n) 'just the file name so we expect it from the Myriad Pst folder
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try

                                    Next

                                    ' A title whose files XML held no usable <f> entries is
                                    ' skipped entirely and does not count as imported.
                                    If files.Count = 0 Then
                                        Continue While
                                    End If

                                    ' Extensions are tried in this fixed order, so the earliest
                                    ' listed format wins. For example, with candidates x.mp3 and
                                    ' x.wav, x.wav is chosen even if it was listed second. If no
                                    ' candidate matches any extension, soundFileName stays empty.
                                    For Each itm In {".wav", ".snd", ".flac", ".mp3", ".mp2"}
                                        Dim fn As String = files.FirstOrDefault(Function(s) s.EndsWith(itm, StringComparison.InvariantCultureIgnoreCase))
                                        If Not String.IsNullOrWhiteSpace(fn) Then
                                            soundFileName = fn
                                            Exit For
                                        End If
                                    Next
                                End If

                            Else
                                ' For SQL Anywhere the query returns a single sound file per title
                                ' as a folder and a file name, and a title with no file name is
                                ' skipped.
                                Dim audioPath As String = ""
                                audioPath = DatabaseMethods.SafeItem(reader, "AudioPath", "")
                                soundFileName = DatabaseMethods.SafeItem(reader, "AudioFilename", "")
                                If String.IsNullOrWhiteSpace(soundFileName) Then
                                    'No File 
                                    Continue While 'next
                                End If

                                ' A chosen replacement folder overrides both the stored path and
                                ' UseDaletSoundPaths. Only the file name part is kept, so it is
                                ' looked for directly in that folder.
                                If daletLibraryFolder > "" Then
                                    soundFileName = IO.Path.Combine(daletLibraryFolder, IO.Path.GetFileName(soundFileName))
                                Else
                                    If source.UseDaletSoundPaths Then
                                        If audioPath > "" Then
                                            soundFileName = IO.Path.Combine(audioPath, soundFileName)
                                        End If
                                    End If
                                End If
                            End If

                            ' An existing file marks the row as ready. In header-only mode the row
                            ' counts as ready even when the file is absent, because the import is
                            ' not expected to read the audio.
                            targetFile = soundFileName
                            If ___BRGeneral.CheckFileExists(targetFile) Then
                                allFilesOK = True
                            End If
                            If source.ImportAsHeadersOnly Then 'dont care if the file is missing in header only mode
                                allFilesOK = True
                            End If
                            If Not allFilesOK Then
                                Dim msg = String.Format("cannot find file '{0}'", targetFile)
                                ___BRDebug.Append(msg, DebugMode.Standard, DebugIndent.None)
                                ' Once a replacement folder is in use, a missing file leads to a
                                ' single skip question rather than another folder browse. Yes sets
                                ' SkipMissingFiles, so every later missing file is skipped
                                ' silently. No skips only this file and asks again next time.
                                ' Cancel ends the read loop, and the run still finishes as a
                                ' success.
                                If daletLibraryFolder > "" Then
                                    If SkipMissingFiles Then
                                        Continue While 'next
                                    Else
                                        Dim result As MessageBoxResult = HelperWpf.TopMostMessageBox.Show(String.Format("Do you want the Upgrade tool to skip any files it can't find and just import those that are available in: " & vbNewLine & vbNewLine & "    '{0}", daletLibraryFolder), ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                                        Select Case result
                                            Case MessageBoxResult.Yes
                                                SkipMissingFiles = True
                                                'next
                                                Continue While
                                            Case MessageBoxResult.Cancel
                                                msg = "user cancelled skipping missing files"
                                                ___BRDebug.Append(msg, DebugMode.Standard, DebugIndent.None)
                                                Exit While
                                            Case MessageBoxResult.No
                                                SkipMissingFiles = False
                                                Continue While
                                        End Select
                                        Continue While
                                    End If

                                End If

                                ' Reached when no replacement folder is set yet. Yes is the
                                ' default button. No leaves targetFile unchanged, and the item
                                ' still goes on to the settings and import below. Cancel ends the
                                ' loop.
                                Dim result2 As MessageBoxResult = HelperWpf.TopMostMessageBox.Show(String.Format("The file '{0}' could not be found, do you want to check a different folder?", targetFile), ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes)
                                Select Case result2
                                    Case MessageBoxResult.No

                                    Case MessageBoxResult.Cancel
                                        msg = "user cancelled audio path change question"
                                        ___BRDebug.Append(msg, DebugMode.Standard, DebugIndent.None)
                                        Exit While
                                    Case Else
                                        Dim AudioFilePathFolder = ""
                                        ' The folder browser runs through DispatchService.Invoke,
                                        ' and the lambda writes the chosen path back into the
                                        ' local AudioFilePathFolder. An empty result means the
                                        ' browser was dismissed, and that ends the loop.
                                        DispatchService.Invoke(New Action(Sub()
                                                                              AudioFilePathFolder = BrowseForFolder.ShowDialog(parentWindow, "Where are the audio files located?", "")
                                                                          End Sub))

                                        If String.IsNullOrWhiteSpace(AudioFilePathFolder) Then
                                            msg = "user cancelled audio path browser"
                                            ___BRDebug.Append(msg, DebugMode.Standard, DebugIndent.None)
                                            Exit While
                                        End If

                                        ' Storing the folder here makes it the search location for
                                        ' every remaining row, not just the current one.
                                        daletLibraryFolder = AudioFilePathFolder
                                        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.CBIS_ITEM, "DaletSqlAnywhereImport", $"Changed audio search folder to : '{daletLibraryFolder}'")

                                        ' The current row is retried in the new folder using only
                                        ' its file name. If it is still missing there, the row is
                                        ' skipped after a message, but the folder stays chosen for
                                        ' later rows.
                                        targetFile = IO.Path.Combine(AudioFilePathFolder, IO.Path.GetFileName(targetFile))

                                        If Not ___BRGeneral.CheckFileExists(targetFile) Then
                                            HelperWpf.TopMostMessageBox.Show(String.Format("The audio file '{0}'could not be found in '{1}'", IO.Path.GetFileName(targetFile), AudioFilePathFolder), ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                            Continue While 'next
                                        End If

                                End Select

                            End If

                            'LOAD THE COMMON STUFF

                            With mediaImportFileParams.Settings
                                ' Media start and end come from the mix row. A missing or zero end
                                ' means the whole length. For example, with TotalLengthMs 180000,
                                ' MediaStartMs 500 and MediaEndMs 0, the end becomes 180000.
                                ' Because the start is above 0, ForceMediaLength is set to 0.5 s
                                ' to 180 s, and endMs is 180000.
                                Dim len As Integer = DatabaseMethods.SafeItem(Of Integer)(reader, "TotalLengthMs", 0)
                                Dim introStart As Integer = DatabaseMethods.SafeItem(Of Integer)(reader, "MediaStartMs", 0)
                                Dim introEnd As Integer = DatabaseMethods.SafeItem(Of Integer)(reader, "MediaEndMs", 0)
                                If introEnd = 0 Then
                                    introEnd = len
                                End If
                                Dim endMs As Integer = introEnd
                                ' A forced timing is needed only when the media does not simply
                                ' run from 0 to the total length, or in header-only mode where
                                ' there may be no audio to measure.
                                If mediaImportFileParams.IsHeaderOnlyImport OrElse introStart > 0 OrElse introEnd < len Then 'Set a weird length
                                    .ForceMediaLength = New MediaTiming(TimeSpan.FromMilliseconds(introStart), TimeSpan.FromMilliseconds(introEnd))
                                    If introEnd < endMs Then
                                        endMs = introEnd
                                    End If
                                End If

                                ' The title is always forced, even when the column is empty, in
                                ' which case an empty string is forced.
                                .ForceItemTitle = DatabaseMethods.SafeItem(reader, "ItemTitle", "")

                                ' ForceArtistNames is created before the source-specific parsing,
                                ' so both branches can add to it without a null check.
                                If .ForceArtistNames Is Nothing Then
                                    .ForceArtistNames = New List(Of String)
                                End If

                                If source.SourceType = DaletSourceTypeEnum.MsSqlServer Then
                                    'first look at the 'AllArtists' column
                                    Dim allArtists As String = DatabaseMethods.SafeItem(reader, "AllArtists", "")
                                    If allArtists > "" Then
                                        ' The XML is <artists><a><n>name</n></a>...</artists>. The
                                        ' descendant axis visits every <a>, and an element whose
                                        ' <n> cannot be read is ignored.
                                        Dim xmlAllArtists As XElement = XElement.Parse(allArtists)

                                        For Each xmlArtist As XElement In xmlAllArtists...<a>
                                            Try
                                                Dim artist As String = xmlArtist.<n>.Value
                                                .ForceArtistNames.Add(artist)
                                            Catch ex As Exception
                                            End Try
                                        Next
                                    End If

                                Else
                                    'first look at the 'Artists' column
                                    Dim allArtists As String = DatabaseMethods.SafeItem(reader, "Artists", "")
                                    If allArtists > "" Then
                                        ' The pipe-separated list from list() is split into names,
                                        ' and blank entries are dropped. For example, "A| |B"
                                        ' yields A and B.
                                        Dim artists() = Split(allArtists, "|")
                                        For Each itm In artists
                                            If Trim(itm) > "" Then
                                                .ForceArtistNames.Add(itm)
                                            End If
                                        Next
                                    End If
                                End If

                                ' The interpret column is used as the artist only when no artist
                                ' rows were found, so a listed artist always takes precedence.
                                If .ForceArtistNames Is Nothing OrElse .ForceArtistNames.Count = 0 Then
                                    If DatabaseMethods.SafeItem(reader, "interpret", "") > "" Then
                                        If .ForceArtistNames Is Nothing Then
                                            .ForceArtistNames = New List(Of String)
                                        End If
                                        .ForceArtistNames.Add(DatabaseMethods.SafeItem(reader, "interpret", ""))
                                    End If
                                End If

                                ' Every occurrence of "CATEGORIES/" is removed, ignoring case. For
                                ' example, "categories/Pop/80s" becomes "Pop/80s". A value that
                                ' becomes empty sets no description.
                                Dim itemDesc As String = DatabaseMethods.SafeItem(reader, "ItemDescription", "")
                                If itemDesc > "" Then
                                    itemDesc = Replace(itemDesc, "CATEGORIES/", "", 1, -1, CompareMethod.Text)
                                    If itemDesc > "" Then
                                        .ForceItemDescription = itemDesc
                                    End If
                                End If

                                .ForceAlbumTitle = DatabaseMethods.SafeItem(reader, "AlbumTitle", "")
                                ' A missing Year gives the default Date, 1 January of year 1,
                                ' which fails the 1970 test. Only dates from 1970 onward set a
                                ' release year.
                                Dim itemYear As Date = DatabaseMethods.SafeItem(Of Date)(reader, "Year", Nothing)
                                If itemYear >= New Date(1970, 1, 1) Then
                                    .ForceFirstReleaseYear = itemYear.Year
                                End If

                                Dim ExtRef As String = DatabaseMethods.SafeItem(Of String)(reader, "ExtId", Nothing)
                                If Not String.IsNullOrWhiteSpace(ExtRef) Then
                                    .ForceExternalReference = ExtRef
                                End If

                                ' A missing intro end reads as -1, and 0 is treated the same way,
                                ' so only a positive value forces an intro end.
                                Dim introEndMs As Integer = DatabaseMethods.SafeItem(Of Integer)(reader, "IntroEndMs", -1)
                                If introEndMs > 0 Then
                                    .ForceIntroEnd = TimeSpan.FromMilliseconds(introEndMs)
                                End If

                                ' The extro is forced to the media end worked out above when outro
                                ' timing is kept or in header-only mode. For example, with
                                ' MediaEndMs 175000 the extro is 175 s.
                                If source.PreserveDaletOutroTiming OrElse source.ImportAsHeadersOnly Then
                                    .ForceExtro = TimeSpan.FromMilliseconds(endMs)
                                End If

                                ' Start and end dates are treated as local time and converted to
                                ' UTC. Dates before 1970, including the default for a missing
                                ' value, are ignored.
                                Dim startDate As Date = DatabaseMethods.SafeItem(Of Date)(reader, "StartDateUtc", Nothing)
                                If startDate >= New Date(1970, 1, 1) Then
                                    .ForceStartDateUtc = Date.SpecifyKind(startDate, DateTimeKind.Local).ToUniversalTime
                                End If

                                Dim endDate As Date = DatabaseMethods.SafeItem(Of Date)(reader, "EndDateUtc", Nothing)
                                If endDate >= New Date(1970, 1, 1) Then
                                    .ForceEndDateUtc = Date.SpecifyKind(endDate, DateTimeKind.Local).ToUniversalTime
                                End If

                                ' The comment joined with comment_id 1 becomes a single note of
                                ' type Notes. An empty comment adds no note.
                                Dim Notes As String = DatabaseMethods.SafeItem(reader, "Notes", "")
                                If Notes > "" Then
                                    If .ForceNotes Is Nothing Then
                                        .ForceNotes = New List(Of GaldeLio.MyriadMediaEngineCore6.MediaNote)
                                    End If
                                    .ForceNotes.Add(New MediaNote(Notes, NoteType.NotesTypeEnum.Notes))
                                End If

                            End With

                            'get the Myriad Media row count
                            Dim Media As MyriadMedia = My.Application.MyriadDatabase.Media

                            'firstly check we should import this item or skip it because it's already there
                            Dim existingItem As MediaItem = Media.ReadItem(daletId, False)
                            ' A missing item, or one without length, goes straight to import. For
                            ' an item that has audio, a newer library copy is kept and the row
                            ' skipped. Otherwise the old item is deleted so the import can reuse
                            ' its ID.
                            If existingItem?.HasLength Then
                                'we have an existing attached File
                                '-- if the existing item was modified after the source then don't reimport
                                If existingItem.LastModifiedDateTime.HasValue AndAlso existingItem.LastModifiedDateTime.Value.ToUniversalTime > DatabaseMethods.SafeItem(Of Date)(reader, "LastModifiedUtc", Date.MaxValue) Then
                                    Continue While
                                End If
                                'the source is the same or newer, so delete the existing item before re-importing it
                                Await Media.DeleteItemAsync(daletId, Nothing, False)
                            End If
                            Try
                                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.CBIS_ITEM, "DaletSqlAnywhereImport", $"Importing: '{If(mediaImportFileParams.Settings.ForceItemTitle, "")}' into {daletId}")
                                If source.Progress IsNot Nothing Then
                                    source.Progress.CurrentActionCaption = $"Importing {System.IO.Path.GetFileName(targetFile)} into {daletId}..."
                                End If
                                ' The last argument passed is True. Only a result with Success
                                ' True increases the count. A failure is logged with its reason
                                ' and the loop continues with the next row.
                                Dim importresult = Await Media.ImportMediaFileAsync(daletId, targetFile, mediaImportFileParams, True)
                                If importresult.Success = False Then
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.CBIS_ITEM, "DaletSqlAnywhereImport", $"Import FAILED: '{If(mediaImportFileParams.Settings.ForceItemTitle, "")}' into {daletId} - Reason: {importresult.FailureReason}")
                                Else
                                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.CBIS_ITEM, "DaletSqlAnywhereImport", $"Imported '{If(mediaImportFileParams.Settings.ForceItemTitle, "")}' into {daletId}")
                                    importedCount += 1
                                End If
                            Catch ex As Exception
                                ' Exceptions from a single import are reported and logged, but
                                ' they do not end the run, so one bad file cannot stop the
                                ' remaining titles.
                                Dim reason = ___BRDebug.ReportError("importing the media item", ex, True)
                                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.CBIS_ITEM, "DaletSqlAnywhereImport", $"Import FAILED: '{If(mediaImportFileParams.Settings.ForceItemTitle, "")}' into {daletId} - Reason: {reason}")
                            End Try
                            Media = Nothing

                            ' Cancellation is checked after each item as well as inside ReadAsync,
                            ' so a cancel ends the loop at the next row boundary even when the
                            ' reader does not throw.
                            If cts.IsCancellationRequested Then
                                Exit While
                            End If
                        End While
                    End Using
                End Using
                connection.Close()
            End Using
        Catch cex As TaskCanceledException
            ___BRDebug.ReportError("user clicked cancel", cex, True, True)
            ___BRDebug.ExitMethod2(DebugMode.Standard, "")
            Return If(importedCount > 0, importedCount, -1)
        Catch SqlEx As SAException
            ___BRDebug.ReportError("reading data from SQL Anywhere", SqlEx, False, True)
            ___BRDebug.ExitMethod2(DebugMode.Standard, "")
            Return If(importedCount > 0, importedCount, -1)
        Catch SqlEx As SqlException
            ___BRDebug.ReportError("reading data from Microsoft SQL Server", SqlEx, False, True)
            ___BRDebug.ExitMethod2(DebugMode.Standard, "")
            Return If(importedCount > 0, importedCount, -1)
        Catch ex As Exception
            ___BRDebug.ReportError("reading the data from the server", ex, False, True)
            ___BRDebug.ExitMethod2(DebugMode.Standard, "")
            Return If(importedCount > 0, importedCount, -1)
        End Try
        ' Reached after the loop ends normally, including when the user stops it from one of the
        ' dialogs, so those runs are also marked successful at 100 percent.
        If source.Progress IsNot Nothing Then
            source.Progress.CurrentActionProgress = 100
            source.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
        End If
        ' The final count is sent as a metrics event and written to the application log before it
        ' is returned.
        Metrics.TrackEvent("ImportTitles", Metrics.GetPropertiesFromPairsArray("importedCount", CStr(importedCount)), Nothing)
        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.CBIS_ITEM, "DaletSqlAnywhereImport", $"Imported {importedCount} Dalet 'titles'")
        ___BRDebug.ExitMethod2(DebugMode.Standard, CStr(importedCount))
        Return importedCount
    End Function

    ''' <summary>
    ''' Carries one run's source settings from PromptForDataSourceAsync to ImportTitlesAsync.
    ''' PromptForDataSourceAsync fills in SourceType, the connection details and DatabaseName. It
    ''' leaves the four Boolean switches at False.
    ''' </summary>
    Public Class ImportDataSourceInfoDalet
        Inherits ImportDataSourceInfoBase

        ''' <summary>
        ''' Chooses both the connection type and the query dialect, SQL Server or SQL Anywhere, used
        ''' throughout the import.
        ''' </summary>
        Public Property SourceType As DaletSourceTypeEnum

        ''' <summary>
        ''' Used only when SourceType is MsSqlServer, to open a connection to the database named by
        ''' DatabaseName.
        ''' </summary>
        Public MsSqlConnectionSettings As SqlConnectionSettings

        Public SqlAnywhereConnectionString As String
        Public DatabaseName As String

        ''' <summary>
        ''' True ignores the ID range in ImportMediaParams, so every audio title in the source is
        ''' read.
        ''' </summary>
        Public ImportAllDaletAudioTitles As Boolean

        ''' <summary>
        ''' True joins each file name with the folder stored in the source. False keeps only the
        ''' file name. A replacement folder chosen during the run overrides both.
        ''' </summary>
        Public UseDaletSoundPaths As Boolean

        ''' <summary>
        ''' True forces each item's extro to the media end read from the source mix data.
        ''' </summary>
        Public PreserveDaletOutroTiming As Boolean

        ''' <summary>
        ''' True lets items import without their audio file being present and, for SQL Server
        ''' sources, marks the import as header-only. It also forces the media length and extro from
        ''' the source timings.
        ''' </summary>
        Public ImportAsHeadersOnly As Boolean

        ''' <summary>
        ''' Shows the database name, which is the SQL Anywhere database name when that source type
        ''' was chosen.
        ''' </summary>
        Public Overrides ReadOnly Property Caption As String
            Get
                Return DatabaseName
            End Get
        End Property
    End Class

End Class
