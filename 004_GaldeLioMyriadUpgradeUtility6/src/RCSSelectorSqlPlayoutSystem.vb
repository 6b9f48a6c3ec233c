' Reads categories, code attributes and per-item metadata from a scheduling database on SQL Server
' and copies them into the application's media database. PromptForDataSourceAsync picks a server
' and database and returns an ImportDataSourceInfoRCSSelectorSql. ImportAttributeNamesAsync then
' writes station attributes and fills that object's AttributeMappings. ImportMediaItemsAsync reads
' every program element and uses those mappings to turn source code values into item attributes,
' so it must run after ImportAttributeNamesAsync on the same settings object or code attributes
' are dropped. GetCatNumber turns single-character category IDs into the category numbers both
' import steps share, and failures come back as Nothing, False or -1.
Option Explicit On
Option Strict On
Imports System.Windows
Imports System.Xml.Linq
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadMediaEngineCore6.AttributeTypeInfo
Imports GaldeLio.MyriadMediaEngineCore6.CategoryLevelInfo
Imports System.Collections.Concurrent
Imports System.Collections.Generic

''' <summary>
''' Import source for one SQL Server scheduling database; every import step takes the nested
''' settings object produced by PromptForDataSourceAsync and returns failure instead of throwing.
''' </summary>
Public Class RCSSelectorSqlPlayoutSystem : Inherits SourcePlayoutSystemBase
#Region "Public Classes"
  ''' <summary>
  ''' Carries the chosen server, database and import options between the prompt and import steps,
  ''' plus the code-value mappings built by the attribute import.
  ''' </summary>
  Public Class ImportDataSourceInfoRCSSelectorSql : Inherits SourcePlayoutSystemBase.ImportDataSourceInfoBase
    Public Sub New()
      MyBase.New()
    End Sub
    Public SqlConnectionSettings As GaldeLio.Common6.SqlConnectionSettings
    Public DatabaseName As String
    Public ImportTitlesAndArtists As Boolean
    Public ImportIntroTiming As Boolean
    Public ImportExtroTiming As Boolean
    ''' <summary>
    ''' Keyed by target attribute type, then by the source code value string, giving the attribute
    ''' number (the CodeValues seq) written for that value; filled by ImportAttributeNamesAsync and
    ''' read by ImportMediaItemsAsync.
    ''' </summary>
    Public AttributeMappings As New Dictionary(Of AttributesTypeEnum, Dictionary(Of String, Integer))
    ''' <summary>
    ''' When True, each source row only updates an existing item found by external reference; rows
    ''' with no match are skipped.
    ''' </summary>
    Public ImportAsHeadersOnly As Boolean = True

    ''' <summary>
    ''' The database name alone identifies the source in captions.
    ''' </summary>
    Public Overrides ReadOnly Property Caption As String
      Get
        Return Me.DatabaseName
      End Get
    End Property
  End Class
#End Region
#Region "Public methods"
  ''' <summary>
  ''' Returns Nothing on cancel, on connection failure or when no usable database is found;
  ''' otherwise returns settings holding the connection and the chosen database name.
  ''' </summary>
  Public Overrides Async Function PromptForDataSourceAsync(parentWindow As Windows.Window, silentMode As Boolean) As Task(Of SourcePlayoutSystemBase.ImportDataSourceInfoBase)
    ' Starts from the last saved connection string so the dialog opens with the previous choice.
    Dim sqlSettings As New GaldeLio.Common6.SqlConnectionSettings With {.ConnectionString = My.Settings.RcsSelectorSqlConnectionString}
    sqlSettings.ValidateConnectionString()
    ' In silent mode the dialog is skipped and the saved connection string is used as is.
    If Not silentMode Then
      If Not SqlConnectionSettingsWindow.Show(parentWindow, sqlSettings) Then
        Return Nothing
      End If
    End If
    '   get available databases
    Dim databases As New List(Of String)

    Using waiter As New GaldeLio.Common6.WaitCursor
      Try
        Using sql As New SqlConnection(sqlSettings.ConnectionString)
          Await sql.OpenAsync()

          ' State 0 keeps only online databases, and HAS_DBACCESS keeps only those the current
          ' login can open.
          Using cmd As New SqlCommand("SELECT [Name] from sys.databases WHERE  (state = 0) AND (HAS_DBACCESS(name) = 1);", sql)
            Using dataReader As SqlDataReader = Await cmd.ExecuteReaderAsync()
              While Await dataReader.ReadAsync
                Dim name As String = DatabaseMethods.SafeItem(dataReader, "Name", "")
                Dim lower As String = name.ToLower
                Select Case lower
                  ' The comparison uses the lowercased name, so system databases are skipped
                  ' whatever their case.
                  Case "master", "model", "msdb", "tempdb", "reportserver", "reportservertempdb"
                    'don't include these system database
                  Case Else
                    If name.IndexOf("$"c) >= 0 Then
                      'skip datbases with $ as they are not user databases
                    Else
                      databases.Add(name)
                    End If
                End Select
              End While
              dataReader.Close()
            End Using
          End Using
          sql.Close()
        End Using
      Catch ex As System.Data.SqlClient.SqlException
        ___BRDebug.ReportError($"opening a connection to the database server '{GetServerName(sqlSettings.ConnectionString)}'", ex, False)
        ___BRDebug.ExitMethod("failed to open connection (sqlexception)")
        Return Nothing
      Catch ex As Exception
        ___BRDebug.ReportError($"opening a connection to the database server '{GetServerName(sqlSettings.ConnectionString)}'", ex, False)
        ___BRDebug.ExitMethod("failed to open connection")
        Return Nothing
      End Try
    End Using
    ' Reached when the server answers but lists no user databases.
    If databases.Count <= 0 Then
      MessageBox.Show("The database server does not have any accessible databases, you may need to check the Server Name or instance, and verify the Username and password are valid", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
      ___BRDebug.ExitMethod2(DebugMode.Trace, "NO databases")
      Return Nothing
    End If

    '   test each database
    Dim installedDatabases As New ConcurrentBag(Of String)
    Using waiter As New GaldeLio.Common6.WaitCursor
      ' Databases are probed concurrently, so results go into a ConcurrentBag rather than a List.
      ' In interactive mode every listed database is accepted without probing; only silent mode
      ' probes.
      Parallel.ForEach(databases, Sub(dbName)
                                    Try
                                      If Not silentMode Then
                                        installedDatabases.Add(dbName)
                                        Exit Sub
                                      End If

                                      ' Appends the database name to the saved connection string
                                      ' so each probe opens that database.
                                      Using sql As New SqlConnection(sqlSettings.ConnectionString & "Initial Catalog=" & dbName & ";")
                                        sql.Open()
                                        Try
                                          ' The count query only succeeds where a ProgramElement
                                          ' table exists; any failure lands in the inner catch and
                                          ' the database is left out.
                                          Using cmd As New SqlCommand("SELECT Count([programElementID]) From ProgramElement", sql)
                                            DatabaseMethods.ExecuteScalarRetry(cmd, 5, 250)
                                          End Using      'command
                                          installedDatabases.Add(dbName)
                                        Catch ex As Exception
                                          'NOT an RCS database
                                        End Try
                                      End Using 'sql connection
                                    Catch ex As Exception

                                    End Try
                                  End Sub)


    End Using
    ' Silent mode lands here when no database passed the probe.
    If installedDatabases.Count <= 0 Then
      MessageBox.Show("The database server does not have any accessible databases, you may need to check the Server Name or instance, and verify the Username and password are valid", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
      ___BRDebug.ExitMethod2(DebugMode.Trace, "NO databases")
      Return Nothing
    End If

    If silentMode Then
      ' Silent mode takes a single passing database without asking the user.
      Return New ImportDataSourceInfoRCSSelectorSql With {.SqlConnectionSettings = sqlSettings, .DatabaseName = installedDatabases.FirstOrDefault}
    End If

    Dim toForm As New List(Of GaldeLio.Common6.DatabaseDescription)
    ' Sorted by name so the picker lists databases alphabetically.
    For Each dbItem In installedDatabases.OrderBy(Function(d) d)
      toForm.Add(New GaldeLio.Common6.DatabaseDescription With {.Description = dbItem, .DBName = dbItem, .DBConnect = sqlSettings.ConnectionString, .DatabaseType = CType(-1, GaldeLio.Common6.DatabaseDescription.DatabaseTypeEnum)})
    Next
    ' Preselects the database saved from the previous run; a blank result means the user
    ' cancelled.
    Dim selectedDatabase As String = SelectDatabaseWindow.Show(parentWindow, toForm, "Select RCS Selector database to import from", New SelectDatabaseParams With {.AllowEditing = False, .SelectedDatabase = My.Settings.RcsSelectorSqlDatabaseName})
    If String.IsNullOrWhiteSpace(selectedDatabase) Then
      '   no database selected -cancelled
      ___BRDebug.ExitMethod2(DebugMode.Trace, "no database selected by user")
      Return Nothing
    End If
    Dim resultSettings As New ImportDataSourceInfoRCSSelectorSql With {.SqlConnectionSettings = sqlSettings, .DatabaseName = selectedDatabase}

    '   store user choices as defaults
    My.Settings.RcsSelectorSqlConnectionString = sqlSettings.ConnectionString
    ' The connection and database are saved only after a successful pick, so a cancelled prompt
    ' keeps the old defaults.
    My.Settings.RcsSelectorSqlDatabaseName = selectedDatabase
    Try
      ' A failed settings save does not cancel the import; the defaults are simply not remembered.
      My.Settings.Save()
    Catch ex As Exception
      'quietly fails
    End Try

    Return resultSettings
  End Function

  ''' <summary>
  ''' Used only to name the server in error reports; a connection string that cannot be parsed
  ''' yields an empty name instead of a second exception.
  ''' </summary>
  Private Shared Function GetServerName(connectionString As String) As String
    Try
      Return New SqlConnectionStringBuilder(connectionString).DataSource
    Catch ex As Exception
      Return ""
    End Try
  End Function
#End Region
#Region "Attributes"
  ''' <summary>
  ''' Returns True when all categories and code attributes are written; a failed attribute write or
  ''' any exception returns False, leaving rows written so far in place.
  ''' </summary>
  Public Overrides Async Function ImportAttributeNamesAsync(parentWindow As Windows.Window, sourceBase As SourcePlayoutSystemBase.ImportDataSourceInfoBase) As Task(Of Boolean)
    ___BRDebug.EnterMethod2(DebugMode.Trace, "")
    Me.Metrics.TrackEvent("ImportAttributeNames")

    If TypeOf sourceBase IsNot ImportDataSourceInfoRCSSelectorSql Then
      ___BRDebug.ExitMethod2(DebugMode.Trace, "Invalid DataSource Object")
      Return False
    End If
    Dim stationEnablerSet As Boolean
    'in Myriad the USERID is set to 0 for all RCS Stations
    Const rcsStationId As Integer = 0


    Dim artistGroups As List(Of GaldeLio.MyriadMediaEngineCore6.ArtistGroupInfo) = Nothing
    ' Artist groups are only loaded, and seq 3 codes only turned into artist groups, when this
    ' station feature is enabled.
    stationEnablerSet = Await My.Application.MyriadDatabase.IsStationFeatureEnabledAsync(0, EnablerCodeFeaturesFlags.RecordCodes)
    If stationEnablerSet Then
      ' The null-conditional leaves artistGroups as Nothing if the read returns no result, which
      ' skips the artist-group branch below.
      artistGroups = (Await My.Application.MyriadDatabase.Media.ReadAllArtistGroupsAsync(True, False))?.Result
    End If
    Dim sourceSettings = DirectCast(sourceBase, ImportDataSourceInfoRCSSelectorSql)

    '   Clean out any existing Attribute Mapping from a previous export
    sourceSettings.AttributeMappings.Clear()

    Using waiter As New GaldeLio.Common6.WaitCursor
      ' read existing station attributes
      MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.System, "RCSSelectorSQLImport", "Reading existing Station Attributes")
      If sourceSettings.Progress IsNot Nothing Then
        sourceSettings.Progress.AddAction("Importing Category Names")
      End If

      ' Existing attributes are read once so each source row can be matched against them instead
      ' of queried separately.
      Dim stationAttributes = Await My.Application.MyriadDatabase.ReadStationAttributesAsync(rcsStationId, CType(-1, MediaItemTypes), CType(-1, AttributesTypeEnum), False)

      ' get the source attributes from the RCS database
      MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.System, "RCSSelectorSQLImport", "Importing RCS Selector Categories/Attributes")

      Try
        Dim rowCount As Integer = 0

        ' Both queries share this one connection; each reader is disposed before the next command
        ' runs, since only one open reader per connection is allowed by default.
        Using connection As SqlConnection = Await sourceSettings.SqlConnectionSettings.GetDatabaseConnectionAsync(sourceSettings.DatabaseName, False)
          Dim categorySelectSql As String = "SELECT [categoryID]
      ,[ID]
      ,[name]
      ,[sortOrder]
      ,[categoryType]
  FROM [dbo].[Category]
order by CategoryType,SortOrder"

          Using cmd As New SqlCommand(categorySelectSql, connection)
            Using dataReader As SqlDataReader = Await cmd.ExecuteReaderAsync
              While Await dataReader.ReadAsync
                Dim categoryType As MediaItemTypes = MediaItemTypes.Media

                ' Category type 0 becomes music and 1 becomes audio; any other type is skipped.
                Select Case DatabaseMethods.SafeItem(Of Integer)(dataReader, "CategoryType", 0)
                  Case 0
                    'music
                    categoryType = MediaItemTypes.MediaMusic
                  Case 1
                    'audio
                    categoryType = MediaItemTypes.MediaAudio
                  Case Else
                    'unknown
                    Continue While
                End Select

                ' Uppercased so lowercase IDs give the same category number as GetCatNumber's
                ' uppercase range.
                Dim idString As String = DatabaseMethods.SafeItem(dataReader, "ID", "").ToUpper

                ' Only single-character IDs become categories; longer or empty IDs are ignored
                ' here.
                If idString.Length = 1 Then
                  'convert the category id to the RCS category number
                  Dim catNumber As Integer = GetCatNumber(idString)

                  ' Example: ID "B" named "Ballads" gives the description "B - Ballads" at
                  ' category number 2.
                  Dim catDescription As String = idString & " - " & DatabaseMethods.SafeItem(dataReader, "Name", "")
                  'does it already exist
                  Dim existingAttribute = stationAttributes.Where(Function(a) a.ItemType = categoryType And a.AttributeType = AttributesTypeEnum.ItemCategory And a.AttributeNumber = catNumber).FirstOrDefault
                  If existingAttribute IsNot Nothing Then
                    'yes - update the name if required
                    If existingAttribute.Description <> catDescription Then
                      'a category description has changed or been added
                      existingAttribute.Description = catDescription
                      ' A failed write aborts the whole attribute import with False.
                      If My.Application.MyriadDatabase.WriteStationAttribute(existingAttribute, False) = False Then
                        ___BRDebug.ExitMethod2(DebugMode.Trace, "Failed to write existing Category")
                        Return False
                      End If
                      ' rowCount counts only attributes that were created or renamed, not rows
                      ' already up to date.
                      rowCount += 1
                    End If
                  Else
                    ' no - create and add
                    Dim newAttribute = New StationAttribute(rcsStationId, categoryType, AttributesTypeEnum.ItemCategory, catNumber, catDescription)

                    If My.Application.MyriadDatabase.WriteStationAttribute(newAttribute, False) = False Then
                      ___BRDebug.ExitMethod2(DebugMode.Trace, "Failed to write new Category")
                      Return False
                    End If
                    rowCount += 1

                  End If
                End If


              End While
            End Using
          End Using

          '****** ATTRIBUTE LABELS are selected from a series of joined up tables
          '*SystemTypes is the System Category - Ultrack, Musifile etc
          '*CodeTable select the attribute areas - SONGER, COMPOSER etc
          '*CodeValues contains the attribute values (seq is the ordinal slot (1 to 255)  and name is the attribute label  - this is recorded in the attribute number
          Dim codeSql As String = "SELECT        CodeTable.systemTypeID AS SystemTypeId, SystemTypes.description as SystemTypeDescription, 
			  CodeTable.seq, Code.name AS AttributeTypeName, CodeValues.seq AS AttributeNumber, CodeTable.shortName, CodeTable.longName , CodeValues.value AS CodeValuesValue, 
                         CodeValues.name AS AttributeDescription
FROM            CodeTable INNER JOIN
                         SystemTypes ON CodeTable.systemTypeID = SystemTypes.systemTypeID RIGHT OUTER JOIN
                         Code ON CodeTable.codeID = Code.codeID RIGHT OUTER JOIN
                         CodeValues ON Code.codeID = CodeValues.codeID
WHERE        (CodeTable.systemTypeID <= 1)
ORDER BY SystemTypeId,CodeTable.seq,AttributeTypeName,  AttributeNumber"

          Using cmd As New SqlCommand(codeSql, connection)
            Using dataReader As SqlDataReader = Await cmd.ExecuteReaderAsync
              While Await dataReader.ReadAsync
                ' AttributeNumber is the CodeValues seq, the slot that identifies the value inside
                ' its code table.
                Dim attributeNumber As Integer = DatabaseMethods.SafeItem(Of Integer)(dataReader, "AttributeNumber", 0)
                Dim attributeDescription = DatabaseMethods.SafeItem(dataReader, "AttributeDescription", "")
                Dim attributeValue = DatabaseMethods.SafeItem(dataReader, "CodeValuesValue", "")
                ' Falls back to the raw code value when the value has no label.
                If String.IsNullOrWhiteSpace(attributeDescription) Then attributeDescription = attributeValue
                Dim attributeType As AttributesTypeEnum = AttributesTypeEnum.ItemCategory
                Dim itemType As MediaItemTypes = MediaItemTypes.Media
                ' The query already limits SystemTypeId to 1 or below; rows of type 0 are skipped,
                ' so only type 1 continues, as music.
                Select Case DatabaseMethods.SafeItem(Of Integer)(dataReader, "SystemTypeId", 0)
                  Case 0 'musicfile
                    itemType = MediaItemTypes.MediaAudio
                    Continue While
                  Case 1 'ultrack
                    itemType = MediaItemTypes.MediaMusic
                  Case Else
                    Continue While
                End Select
                'now we are getting the category type, with the itemtype known, we can map them to our attributes.

                Select Case DatabaseMethods.SafeItem(Of Integer)(dataReader, "seq", 0)
                  'this replicates the code table
                  ' type=1 is song artist, 2 = song name, 3= song title , 4=tag, 5 = year release, 6 Gold, 7 current, 8 Hot, 9 throughout Australia, 10 national, 11 circuit, 12 rotation hook, 13 basic, 14 new
                  '   15 is message, 16 = album, 17 =record label
                  Case 1
                    attributeType = AttributesTypeEnum.SongArtist
                  Case 2
                    Continue While
                  Case 3
                    ' Seq 3 values are not station attributes; they become artist groups matched
                    ' by name, ignoring case.
                    If stationEnablerSet AndAlso artistGroups IsNot Nothing Then
                      Dim artistGroup = artistGroups.FirstOrDefault(Function(info) String.Equals(info.ArtistGroupName, attributeDescription, StringComparison.InvariantCultureIgnoreCase))
                      If artistGroup IsNot Nothing Then
                        ' A live group already exists, so nothing is written; a deleted one is
                        ' restored and marked active in the cached list.
                        If artistGroup.IsDeleted = False Then Continue While
                        'if it was deleted - restore it and use it
                        Await My.Application.MyriadDatabase.Media.RestoreArtistGroupAsync(artistGroup.ArtistGroupId)
                        artistGroup.ItemStatus = ItemStatusFlags.None
                        Continue While
                      End If
                      'does not exist at all Artist Groups
                      Dim newArtistGroup As New ArtistGroupInfo(0, attributeDescription)
                      Dim newId = Await My.Application.MyriadDatabase.Media.WriteArtistGroupAsync(newArtistGroup, MyriadMedia.WriteArtistGroupFlags.None)
                      ' A missing result or negative ID counts as a failed write; the group is not
                      ' cached and the import goes on.
                      If newId Is Nothing OrElse newId.Result < 0 Then Continue While
                      ' Cached so a repeated name later in the result set matches it instead of
                      ' writing it again.
                      artistGroups.Add(newArtistGroup)
                    End If
                    Continue While
                  Case 4
                    'not used - tags
                    Continue While
                  Case 5
                    '   year of release
                    If attributeNumber > 6 Then Continue While
                    attributeType = AttributesTypeEnum.SongReleaseYear
                  Case 6 'gold
                    If attributeNumber > 6 Then Continue While
                    attributeType = AttributesTypeEnum.SongGold
                  Case 7 'current
                    If attributeNumber > 6 Then Continue While
                    attributeType = AttributesTypeEnum.SongCurrent
                  Case 8  'hot
                    If attributeNumber > 6 Then Continue While
                    attributeType = AttributesTypeEnum.SongHot
                  Case 9
                    Continue While
                  ' Seq 10 to 14 all map to SongUserDefined, so their values share one mapping
                  ' dictionary; a value repeated across these seqs keeps the first number seen.
                  Case 10 To 14
                    attributeType = AttributesTypeEnum.SongUserDefined
                  Case 15 'messages
                    Continue While
                  Case 16
                    attributeType = AttributesTypeEnum.SongAlbum
                  Case 17
                    attributeType = AttributesTypeEnum.SongArtWork
                  Case Else
                    'don't import anything else
                    Continue While
                End Select

                ' Add the column and the code of this one to the mapping
                If sourceSettings.AttributeMappings.ContainsKey(attributeType) = False Then sourceSettings.AttributeMappings.Add(attributeType, New Dictionary(Of String, Integer))
                Dim myriadAttributeDict = sourceSettings.AttributeMappings(attributeType)
                ' The first number recorded for a code value wins; later duplicates are ignored.
                If myriadAttributeDict.ContainsKey(attributeValue) = False Then myriadAttributeDict.Add(attributeValue, attributeNumber)

                ' Matched on item type, attribute type and number, so a renamed value updates its
                ' existing slot.
                Dim existingAttribute = stationAttributes.Where(Function(a) a.ItemType = itemType AndAlso a.AttributeType = attributeType AndAlso a.AttributeNumber = attributeNumber).FirstOrDefault
                Dim saveAttribute As Boolean = False
                If existingAttribute IsNot Nothing Then

                  'fix the description
                  If existingAttribute.Description <> attributeDescription Then
                    existingAttribute.Description = attributeDescription
                    saveAttribute = True
                  End If
                Else
                  existingAttribute = New StationAttribute(rcsStationId, itemType, attributeType, attributeNumber, attributeDescription)
                  ' Added to the in-memory list so a later row with the same type and number finds
                  ' it instead of creating a duplicate.
                  stationAttributes.Add(existingAttribute)
                  saveAttribute = True
                End If
                If saveAttribute = True Then
                  If My.Application.MyriadDatabase.WriteStationAttribute(existingAttribute, False) = False Then
                    ___BRDebug.ExitMethod2(DebugMode.Trace, "Failed to write new attribute")
                    Return False
                  End If
                  rowCount += 1
                End If
              End While
            End Using
          End Using
        End Using
        ' Progress is only marked complete after both result sets have been processed.
        If sourceSettings.Progress IsNot Nothing Then
          sourceSettings.Progress.CurrentActionProgress = 100
          sourceSettings.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.True
        End If
        GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.System, "RCSSelectorSQLImport", $"Imported and mapped {rowCount} RCS Attributes")

      Catch ex As Exception
        ' Set before the error is reported, so the wait cursor no longer overrides the cursor
        ' during the report.
        waiter.DisableCursorOverride = True
        ___BRDebug.ReportError("reading the attributes from the RCS database", ex, False)
        ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        Return False
      End Try
    End Using
    Return True
  End Function

#End Region
#Region "MEDIA"
  ''' <summary>
  ''' Returns the number of items written, or -1 when params are missing, the source object has the
  ''' wrong type or an exception stops the import.
  ''' </summary>
  Public Overrides Async Function ImportMediaItemsAsync(parentWindow As Windows.Window, sourceBase As SourcePlayoutSystemBase.ImportDataSourceInfoBase, params As SourcePlayoutSystemBase.ImportMediaParams, silentMode As Boolean) As Task(Of Integer)
    ___BRDebug.EnterMethod2(DebugMode.Trace, "")

    ' No parameters means no ID range for progress, so the import refuses to start.
    If params Is Nothing Then
      MessageBox.Show("No import Parameters were supplied to the Import Media system", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
      ___BRDebug.ExitMethod2(DebugMode.Trace, "No params supplied")
      Return -1
    End If
    If TypeOf sourceBase IsNot ImportDataSourceInfoRCSSelectorSql Then
      ___BRDebug.ExitMethod2(DebugMode.Trace, "Invalid DataSource Object")
      Return -1
    End If
    Dim sourceSettings = DirectCast(sourceBase, ImportDataSourceInfoRCSSelectorSql)
    '
    If sourceSettings.Progress IsNot Nothing Then
      sourceSettings.Progress.AddAction("Importing Audio")
    End If

    Dim importedCount As Integer

    Using waiter As New GaldeLio.Common6.WaitCursor
      MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.System, "RCSSelectorSQLImport", "Reading existing Station Attributes")

      Try
        ' One reader streams every program element; the writes go through the application
        ' database, not this connection.
        Using connection As SqlConnection = Await sourceSettings.SqlConnectionSettings.GetDatabaseConnectionAsync(sourceSettings.DatabaseName, False)
          '
          'old style select that uses unnamed columns to get small enough data set
          '
          Dim selectMediaValuesSql As String = "SELECT      ProgramElement.programElementID AS ProgramElementId, ProgramElement.ID AS ExternalReference,ProgramElement.title As ItemTitle,  
			Artist_1.displayName as Artist1Name, Artist_2.displayName as Artist2Name, Artist_3.displayName as Artist3Name, Artist_4.displayName as Artist4Name, 
			ProgramElement.runTime AS ExtroHh, ProgramElement.totalTime AS TotalTimeHh, 
            ProgramElement.startDate, ProgramElement.startTime, ProgramElement.stopDate, ProgramElement.stopTime,  ProgramElement.dateEntered, 
            ProgramElement.lastEdited, ProgramElement.comment, ProgramElement.killDate,
            ProgramElement.thirdPartyAudioFileName,  Cart.dataFileName as FileName,  
            Cart.trimStart, Cart.trimEnd, 
			Cart.hookStart as HookStartHh, Cart.hookEnd as HookEndHh,
			Cart.intro1 as IntroStartHh, Cart.intro2 as IntroMidHh, Cart.intro3 as IntroEndHh,
			Cart.runTime as CartExtroStartHh, Cart.totalTime as CartnTotalLengthHh, 
			SongLinkBase.ISRC,SongLinkBase.Composers,SongLinkBase.Lyricists,SongLinkBase.Publishers,SongLinkBase.arrangers,SongLinkBase.license,SongLinkBase.RecordLabel,SongLinkBase.RecordNumber,SongLinkBase.Promoter,
			SongLinkBase.Opening,SongLinkBase.Ending as Ending,
			Song.PeakYear as FirstReleaseYear,
			AlbumTitle.[Name] as AlbumTitle,

(SELECT		ProgramElementCodes.codePosition as p, ProgramElementCodes.codeValue as v
	FROM	ProgramElementCodes 
	WHERE	ProgramElement.programElementID = ProgramElementCodes.programElementID
	FOR XML PATH('cs'),ROOT ('c')
) AS Codes,

(SELECT         Category.ID as cat, CategoryCategoryLevels.seq as lev,Category.categoryType as type
FROM            CategoryCategoryLevels INNER JOIN
                         Category ON CategoryCategoryLevels.categoryID = Category.categoryID INNER JOIN
                         CategoryLevel ON CategoryCategoryLevels.categoryLevelID = CategoryLevel.categoryLevelID LEFT OUTER JOIN
                         SongLinkBase ON CategoryLevel.levelID = SongLinkBase.[level]

						 where ProgramElement.programElementID=songLinkBaseID
  FOR XML PATH('c'),ROOT ('ca')
) AS Categories


FROM            ProgramElement LEFT OUTER JOIN
                SongLinkBase ON ProgramElement.programElementID = SongLinkBase.songLinkBaseID LEFT OUTER JOIN
                Song ON SongLinkBase.songLinkBaseID = Song.songID LEFT OUTER JOIN
                AlbumTitle ON Song.albumTitle = AlbumTitle.albumTitleID LEFT OUTER JOIN
				Artist as Artist_1 ON Song.artist1 = Artist_1.artistID LEFT OUTER JOIN
                Artist as Artist_2 ON Song.artist2 = Artist_2.artistID LEFT OUTER JOIN
                Artist as Artist_3 ON Song.artist3 = Artist_3.artistID LEFT OUTER JOIN
                Artist as Artist_4 ON Song.artist4 = Artist_4.artistID LEFT OUTER JOIN
                Cart ON ProgramElement.programElementID = Cart.owner
WHERE  (ProgramElement.programElementID<>0)"
          ' Last percentage sent to the progress display, so updates happen only when the rounded
          ' value changes.
          Dim percentageReadInt As Integer = 0

          Using cmd As New SqlCommand(selectMediaValuesSql, connection)
            Using dataReader As SqlDataReader = Await cmd.ExecuteReaderAsync
              While Await dataReader.ReadAsync

                ' Import media items into music library
                Dim mediaId As Integer = DatabaseMethods.SafeItem(Of Integer)(dataReader, "MediaId", 0)
                ' The EndMediaID >= StartMediaID check keeps the divisor at 1 or more. Example:
                ' start 1, end 100, mediaId 50 gives 100 * (49 / 100) = 49 percent.
                If sourceSettings.Progress IsNot Nothing AndAlso params.EndMediaID >= params.StartMediaID Then
                  Dim percentageRead As Double = 100 * ((mediaId - params.StartMediaID) / (params.EndMediaID - params.StartMediaID + 1))

                  If Math.Round(percentageRead) <> percentageReadInt Then
                    percentageReadInt = CInt(Math.Round(percentageRead))
                    sourceSettings.Progress.CurrentActionProgress = percentageReadInt
                  End If
                End If



                ' A fresh parameter set per row, so forced values never carry over from the
                ' previous item.
                Dim importParams As New MyriadMedia.ImportMediaFileParams(MyriadMedia.ImportMediaFileParams.ImportFlags.None)
                With importParams.Settings
                  ' Title and artists are only forced when the option is on; ForceArtistNames
                  ' stays Nothing when all four artist columns are empty.
                  If sourceSettings.ImportTitlesAndArtists Then
                    .ForceItemTitle = DatabaseMethods.SafeItem(dataReader, "ItemTitle", "")

                    .ForceFirstArtistName = Nothing
                    For i = 1 To 4
                      ' Builds the column names Artist1Name to Artist4Name, keeping the source's
                      ' artist order.
                      Dim artistName As String = DatabaseMethods.SafeItem(dataReader, "Artist" & CStr(i) & "Name", "")
                      If artistName > "" Then
                        If .ForceArtistNames Is Nothing Then .ForceArtistNames = New List(Of String)
                        .ForceArtistNames.Add(artistName)
                      End If
                    Next
                  End If
                  .ForceAlbumTitle = DatabaseMethods.SafeItem(dataReader, "AlbumTitle", "")
                  importParams.Settings.ForceFirstReleaseYear = DatabaseMethods.SafeItem(Of Integer)(dataReader, "FirstReleaseYear", 0)
                  Dim externalRef As String = DatabaseMethods.SafeItem(dataReader, "ExternalReference", "").Trim()
                  ' Only a non-blank reference is forced; the headers-only lookup below depends on
                  ' it.
                  If Not String.IsNullOrWhiteSpace(externalRef) Then .ForceExternalReference = externalRef

                  If sourceSettings.ImportIntroTiming Then
                    Dim introEndhh As Integer = DatabaseMethods.SafeItem(Of Integer)(dataReader, "IntroEndHh", -1)
                    ' Source timings are multiplied by 10 to get milliseconds, so 1250 becomes
                    ' 12,500 ms; zero or missing values leave the intro unforced.
                    If introEndhh > 0 Then .ForceIntroEnd = TimeSpan.FromMilliseconds(introEndhh * 10)
                  End If
                  If sourceSettings.ImportExtroTiming Then
                    Dim extrohh As Integer = DatabaseMethods.SafeItem(Of Integer)(dataReader, "ExtroHh", -1)
                    If extrohh > 0 Then .ForceExtro = TimeSpan.FromMilliseconds(extrohh * 10)
                  End If
                  Dim hookstart As Integer = DatabaseMethods.SafeItem(Of Integer)(dataReader, "HookStartHh", -1)
                  ' Hook points are only forced when both start and end are positive, so a
                  ' half-defined hook is ignored.
                  If hookstart > 0 Then
                    Dim hookend As Integer = DatabaseMethods.SafeItem(Of Integer)(dataReader, "hookEndHh", -1)
                    If hookstart > 0 And hookend > 0 Then
                      .ForceHookStart = TimeSpan.FromMilliseconds(hookstart * 10)
                      .ForceHookEnd = TimeSpan.FromMilliseconds(hookend * 10)
                    End If
                  End If

                  Dim categories As String = DatabaseMethods.SafeItem(dataReader, "categories", "")
                  If categories > "" Then
                    ' The Categories column holds XML built by FOR XML PATH('c'), ROOT('ca'), one
                    ' c element per category with cat, lev and type children.
                    Dim categoriesElement As XElement = XElement.Parse(categories)
                    For Each categoryelement In categoriesElement.Descendants("c")
                      ' Each category is parsed inside its own try, so a bad element is skipped
                      ' and the rest still apply.
                      Try
                        '   if we are here the category is the lowest level of category
                        Dim catId = categoryelement.Elements("cat").Value
                        ' Type 0 forces music and 1 forces audio; with several categories the last
                        ' one decides the item type.
                        Select Case CInt(CInt(Val(categoryelement.Elements("type").Value)))
                          Case 0 '    Music
                            .ForceItemType = MediaItemTypes.MediaMusic
                          Case 1 '    Audio
                            .ForceItemType = MediaItemTypes.MediaAudio
                        End Select

                        ' convert this to the right category
                        Dim catNumber = GetCatNumber(catId)
                        ' GetCatNumber returns 0 for characters outside 0-9 and A-Z, and those
                        ' categories are not added.
                        If catNumber > 0 Then
                          If .ForceAttributes Is Nothing Then .ForceAttributes = New List(Of ItemAttribute)
                          ' The next slot is one past the last ItemCategory index already forced;
                          ' the first category gets index 1, the second index 2.
                          Dim attrIndex = .ForceAttributes.Where(Function(a) a.StationId = 0 AndAlso a.AttributeType = AttributesTypeEnum.ItemCategory).Select(Function(a) a.AttributeIndex).LastOrDefault()
                          Dim catAttribute As New ItemAttribute(0, AttributesTypeEnum.ItemCategory, attrIndex + 1, catNumber)
                          .AddForceAttribute(catAttribute)
                        End If
                      Catch ex As Exception

                      End Try
                    Next


                  End If
                  ' add the codes to .ForceAttributes
                  Dim codes As String = DatabaseMethods.SafeItem(dataReader, "codes", "")
                  ' The Codes column holds XML from FOR XML PATH('cs'), ROOT('c'), one cs element
                  ' per code with position p and value v.
                  If codes > "" Then
                    Dim codesElement As XElement = XElement.Parse(codes)
                    For Each code In codesElement.Descendants("cs")
                      Try
                        Dim codePosition As Integer = CInt(Val(code.Elements("p").Value))
                        Dim attributeValue As String = code.Elements("v").Value
                        Dim eneryCodeType As AttributesTypeEnum = AttributesTypeEnum.SongTag

                        ' Positions match the seq numbers used by ImportAttributeNamesAsync;
                        ' position 2 falls to Case Else and positions 3, 4, 9 and 15 are skipped.
                        Select Case codePosition
                          Case 1
                            eneryCodeType = AttributesTypeEnum.SongArtist
                          Case 3
                            Continue For
                          Case 4
                            Continue For
                          Case 5 '    year of release
                            eneryCodeType = AttributesTypeEnum.SongReleaseYear
                          Case 6 'gold
                            eneryCodeType = AttributesTypeEnum.SongGold
                          Case 7 'current
                            eneryCodeType = AttributesTypeEnum.SongCurrent
                          Case 8  'hot
                            eneryCodeType = AttributesTypeEnum.SongHot
                          Case 9  'Throughout Australia,
                            Continue For
                          Case 10 To 14
                            eneryCodeType = AttributesTypeEnum.SongUserDefined
                          Case 15
                            Continue For
                          Case 16
                            eneryCodeType = AttributesTypeEnum.SongAlbum
                          Case 17
                            eneryCodeType = AttributesTypeEnum.SongArtWork
                          Case Else
                            Continue For
                        End Select

                        ' A code is forced only if the attribute import mapped both its type and
                        ' its value; anything else is dropped silently.
                        If sourceSettings.AttributeMappings.ContainsKey(eneryCodeType) Then
                          Dim attributeMapping = sourceSettings.AttributeMappings(eneryCodeType)
                          If attributeMapping.ContainsKey(attributeValue) Then
                            If .ForceAttributes Is Nothing Then .ForceAttributes = New List(Of ItemAttribute)
                            ' get the next index
                            Dim itemAttributeIndex As Integer = attributeMapping(attributeValue)
                            Dim attrIndex = .ForceAttributes.Where(Function(a) a.StationId = 0 AndAlso a.AttributeType = eneryCodeType).Select(Function(a) a.AttributeIndex).LastOrDefault()
                            Dim catAttribute As New ItemAttribute(0, eneryCodeType, attrIndex + 1, itemAttributeIndex)
                            .AddForceAttribute(catAttribute)

                          End If

                        End If
                      Catch ex As Exception

                      End Try
                    Next


                  End If

                  Dim ending = DatabaseMethods.SafeItem(dataReader, "Ending", "")
                  If ending > "" Then
                    ' SF means segue; E, NF and C mean sharp end; F means fade. The explicit cases
                    ' are matched first, so SF and NF are not caught by the F search below.
                    Select Case ending.ToUpper
                      Case "SF"
                        .ForceEnding = MediaEndingEnum.Segueing
                      Case "E"
                        .ForceEnding = MediaEndingEnum.SharpEnd
                      Case "F"
                        .ForceEnding = MediaEndingEnum.FadingEnd
                      Case "NF"
                        .ForceEnding = MediaEndingEnum.SharpEnd
                      Case "C"
                        .ForceEnding = MediaEndingEnum.SharpEnd
                      Case Else
                        ' Any other code that contains an F is treated as a fade; codes without
                        ' one leave the ending unforced.
                        If ending.IndexOf("F", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                          .ForceEnding = MediaEndingEnum.FadingEnd
                        End If

                    End Select
                  End If


                  .ForceISRC = DatabaseMethods.SafeItem(dataReader, "ISRC", "")
                  .ForceComposer = DatabaseMethods.SafeItem(dataReader, "Composers", "")
                  .ForcePublisher = DatabaseMethods.SafeItem(dataReader, "Publishers", "")
                  .ForceRecordLabel = DatabaseMethods.SafeItem(dataReader, "RecordLabel", "")
                  .ForceRecordingNumber = DatabaseMethods.SafeItem(dataReader, "RecordNumber", "")
                  .ForceCopyrightTitle = DatabaseMethods.SafeItem(Of String)(dataReader, "CopyrightTitle", Nothing)

                End With

                Dim mediaCore As MyriadMedia = My.Application.MyriadDatabase.Media


                ' In headers-only mode the source row's own ID is replaced by the ID of the
                ' library item with the same external reference.
                If sourceSettings.ImportAsHeadersOnly = True Then
                  ' Search for an existing item based upon an external reference
                  Dim externalRef As String = importParams.Settings.ForceExternalReference
                  Dim externalMediaId As Integer = 0
                  If externalRef > "" Then externalMediaId = Await mediaCore.FindMediaIdByExternalReferenceAsync(externalRef, False)

                  ' A row with no external reference, or one that no item matches, is logged and
                  ' skipped without counting as a failure.
                  If externalMediaId <= 0 Then
                    MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.System, "RCSSelectorSQLImport", $"Couldn't resolve a Media ID to import: '{If(importParams.Settings.ForceItemTitle, "")}' into")
                    Continue While
                  End If
                  mediaId = externalMediaId
                End If

                ' The full existing item is read so applying the import parameters changes only
                ' the forced fields and keeps the original ID.
                Dim importItem As MediaItem = mediaCore.ReadEntireItem(mediaId, False)
                ' Merge it into the existing item, retaining the ID of the original
                If sourceSettings.ImportAsHeadersOnly = True Then
                  Call mediaCore.ApplyImportParamsToMediaItem(importItem, importParams, "")

                  ' And make the actual changes to the library
                  Call mediaCore.WriteItem(importItem, MediaItemAdditionalInfoEnum.ItemInfoEverything, MyriadMedia.WriteMediaItemFlags.None)
                  ' importedCount only grows on this write path and is both the return value and
                  ' the logged total.
                  importedCount += 1
                End If
              End While
            End Using
          End Using
        End Using
        ' Reaching here means the reader was exhausted without an exception.
        If sourceSettings.Progress IsNot Nothing Then
          sourceSettings.Progress.CurrentActionProgress = 100
          sourceSettings.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.True
        End If

        Me.Metrics.TrackEvent("ImportMediaItems",
          Common6.Metrics.GetPropertiesFromPairsArray("importedCount", CStr(importedCount)), Nothing)

        GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.System, "RCSSelectorSQLImport", $"Imported {importedCount} RCS Selector items")

        Return importedCount
      Catch ex As Exception
        waiter.DisableCursorOverride = True
        ___BRDebug.ReportError("reading the audio  from the PlayoutONE database", ex, False)
        ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        Return -1
      End Try


    End Using


  End Function

  ''' <summary>
  ''' Maps the first character of a category ID to a number: A to Z give 1 to 26, 0 to 9 give 27 to
  ''' 36, anything else gives 0. Example: "B" is 66 - 64 = 2, and "3" is 26 + 51 - 48 + 1 = 30.
  ''' </summary>
  Private Function GetCatNumber(catIdString As String) As Integer
    'this is the number of the column that the A-01,A-02 etc are stored in
    Dim catNumber As Integer = 0

    ' Asc reads only the first character and throws on an empty string; in the media import that
    ' exception is caught by the per-category try.
    Select Case Asc(catIdString)
      Case 48 To 57
        'A valid 0-9 only use 1st char
        catNumber = 26 + Asc(catIdString) - 48 + 1
      Case 65 To 90
        'A valid A-Z only use 1st char
        catNumber = Asc(catIdString.ToUpper) - 64
    End Select
    Return catNumber
  End Function


#End Region
End Class
