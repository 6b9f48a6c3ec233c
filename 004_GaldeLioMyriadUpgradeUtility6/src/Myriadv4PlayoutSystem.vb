' Imports a legacy v4 AudioWall and its SQL settings into the v6 database.
' PromptForDataSourceAsync finds Audwall.ini in the media folder for ID 1 and calls
' CheckForUpgradeIssues. That call fills UpgradeIssues and sets the last cart number and the
' categories flag, which the later imports read, so it must run first. ImportMediaItemsAsync walks
' a range of cart numbers and turns each legacy .lst file, with its .inf, .txt, .dab and image
' side files, into a MediaItem through ReadLegacyCartAsMedia. It writes new or newer items,
' rebuilds thumbnails, and first imports categories through ImportAttributeNamesAsync when none
' exist. ImportDatabaseSettingsAsync separately maps rows of the legacy Settings table onto v6
' station settings and saves them, and every import reports its duration and a result event
' through one shared metrics watcher.
Imports GaldeLio.Common6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.LegacyMyriad4
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media

Public Class Myriadv4PlayoutSystem
    Inherits SourcePlayoutSystemBase

    ''' <summary>
    ''' A single watcher bound to this instance records the duration metrics and the result events
    ''' of every import and check in this class.
    ''' </summary>
    Private _Metrics As New Metrics.ObjectWatcher(Me)

    ''' <summary>
    ''' Describes the legacy source chosen for import. PromptForDataSourceAsync creates it but
    ''' leaves both fields unset, so Caption is Nothing until a caller fills DatabaseName.
    ''' </summary>
    Public Class ImportDataSourceInfoMyriad4
        Inherits ImportDataSourceInfoBase

        Public Overrides ReadOnly Property Caption As String
            Get
                Return DatabaseName
            End Get
        End Property

        ''' <summary>
        ''' Public fields with no validation; nothing in this class reads them after construction.
        ''' </summary>
        Public SqlConnectionSettings As SqlConnectionSettings
        Public DatabaseName As String

    End Class

    ''' <summary>
    ''' Import options. When ImportEntireAudiowall is True, the inherited StartMediaId and
    ''' EndMediaId are ignored and the range runs from 1 to the last cart number. CancellationToken
    ''' is checked once per cart.
    ''' </summary>
    Public Class ImportParams
        Inherits ImportMediaParams

        Public ImportEntireAudiowall As Boolean
        Public CancellationToken As CancellationToken

    End Class

    ''' <summary>
    ''' Returns the number of carts written to the v6 database, 0 when params is Nothing, or -1 for
    ''' a wrong source type or when the user stops after a failed write. params must be an
    ''' ImportParams, because the DirectCast below throws for any other ImportMediaParams.
    ''' </summary>
    Public Overrides Async Function ImportMediaItemsAsync(parentWindow As Window, sourceBase As ImportDataSourceInfoBase, params As ImportMediaParams, silentMode As Boolean) As Task(Of Integer)

        If params Is Nothing Then Return 0
        If TypeOf sourceBase IsNot ImportDataSourceInfoMyriad4 Then
            ___BRDebug.ExitMethod2(DebugMode.Standard, "Invalid DataSource Object")
            Return -1
        End If
        Dim sourceData As ImportDataSourceInfoMyriad4 = sourceBase

        Dim paramsFull = DirectCast(params, ImportParams)
        Dim swAll = Stopwatch.StartNew()

        If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.AddAction("Configuring basic settings")

        ' Collects the numeric values for the "ImportFromv4" event; "result" is added once, either
        ' on the abort path or at the end.
        Dim metricsEventProperties As New Dictionary(Of String, Double)


        ' Raises the stored maximum media ID and persists it as "Media.LastMediaId" when the
        ' legacy cart count is higher, so every cart number the loop can reach lies within the v6
        ' ID range. _LastCartNumber is only set by CheckForUpgradeIssues, so it is 0 here unless
        ' that check has run.
        Dim myriadDatabase As MyriadDatabaseCore6.MyriadDatabase = My.Application.MyriadDatabase
        If _LastCartNumber > myriadDatabase.DatabaseSettings.Media.MaxMediaId Then
            myriadDatabase.DatabaseSettings.Media.MaxMediaId = _LastCartNumber
            myriadDatabase.DatabaseSettings.Setting("Media.LastMediaId", 0) = myriadDatabase.DatabaseSettings.Media.MaxMediaId
        End If
        If params IsNot Nothing Then
            If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.CurrentActionProgress = 100
            If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
        End If
        ' Categories are imported only when station 0 has no song-source-library attributes yet,
        ' so repeated runs do not rewrite them.
        If myriadDatabase.StationsAttributes(0).Where(Function(c) c.AttributeType = Galdelio.MyriadMediaEngineCore6.AttributeTypeInfo.AttributesTypeEnum.stationattribute_songsourcelibrary).Count = 0 Then
            Await ImportAttributeNamesAsync(parentWindow, sourceBase)
        End If

        Dim successCount As Integer = 0
        Dim startCartNumber As Integer = 1
        Dim endCartNumber As Integer = _LastCartNumber
        If Not paramsFull.ImportEntireAudiowall Then
            startCartNumber = params.StartMediaId
            endCartNumber = params.EndMediaId

        End If
        ' Used only for progress. For example, a range of 100 to 299 gives 200 items.
        Dim itemCount As Integer = endCartNumber - startCartNumber + 1
        Dim currentCart As Integer = 0
        ' nextUpdate starts at Date.MinValue, so the first cart always updates the progress
        ' display. After that it updates at most once per second.
        Dim nextUpdate As DateTime
        ' rangeEndCart starts at 0, so the first cart number above it triggers the first batch
        ' read.
        Dim rangeEndCart As Integer
        Dim existingV6Items As MediaItems = Nothing
        If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.AddAction("Importing AudioWall Items:")
        For cartNumber As Integer = startCartNumber To endCartNumber
            If paramsFull.CancellationToken.IsCancellationRequested Then
                'Cancelled
                Exit For
            End If
            ' Existing v6 items are fetched in batches of 500 instead of one query per cart. With
            ' a range of 1 to 1200, the reads cover 1–500, 501–1000 and 1001–1200. Math.Min keeps
            ' the last batch from going past endCartNumber.
            If cartNumber > rangeEndCart Then
                currentCart = cartNumber
                rangeEndCart = Math.Min(currentCart + 500 - 1, endCartNumber)
                existingV6Items = Await My.Application.MyriadDatabase.Media.ReadItemsRangeAsync(currentCart, rangeEndCart, 0, 0, False, MediaItemAdditionalInfoEnum.Images, MediaItemExtraInfoEnum.None, False)
            End If
            If sourceBase.Progress IsNot Nothing AndAlso (Date.UtcNow - nextUpdate) >= TimeSpan.FromSeconds(1) Then
                nextUpdate = Date.UtcNow
                ' VB's / gives a Double, so the fraction is not truncated. For a range of 100 to
                ' 299, cart 149 gives 100 * (50 / 200) = 25.
                sourceBase.Progress.CurrentActionProgress = 100 * ((cartNumber - startCartNumber + 1) / itemCount)
                sourceBase.Progress.CurrentActionCaption = $"Importing cart {cartNumber} ({cartNumber - startCartNumber + 1} of {itemCount})"
            End If
            ' Nothing means the cart has no usable base filename, could not be filled from its
            ' .lst file, or has a negative file length. Such carts are skipped without being
            ' counted.
            Dim v6Item As MediaItem = ReadLegacyCartAsMedia(cartNumber)
            If v6Item Is Nothing Then Continue For
            If v6Item.TotalLength.TotalSeconds >= 0 Then
                ' Looks only in the current batch. The batch always covers cartNumber because it
                ' was reloaded once the cart passed rangeEndCart.
                Dim existingItem = (From m In existingV6Items Where m.MediaId.Equals(cartNumber)).FirstOrDefault
                Dim forceWriteToDb As Boolean = False
                Dim processThumbnails As Boolean = False
                ' Decision table: a cart missing from v6, or one modified more recently in v4, is
                ' written and gets thumbnails. An unchanged cart gets only thumbnails when v6
                ' holds no images or its first small thumbnail path is empty or missing on disk.
                ' Any other cart is left untouched.
                If existingItem Is Nothing Then
                    forceWriteToDb = True
                    processThumbnails = True
                ElseIf v6Item.LastModifiedDateTime > existingItem.LastModifiedDateTime Then
                    forceWriteToDb = True
                    processThumbnails = True
                ElseIf existingItem.ImageLocations.Count = 0 Then
                    processThumbnails = True
                ElseIf existingItem.ImageLocations.FirstOrDefault.SmallThumbnailLocation = "" OrElse Not System.IO.File.Exists(existingItem.ImageLocations.FirstOrDefault.SmallThumbnailLocation) Then
                    processThumbnails = True
                End If

                ' Only items being written pick up extra metadata from the .inf file next to the
                ' cart's MPEG audio filename.
                If forceWriteToDb Then
                    'Check to see if there are any more legacy metadata information we can grab
                    Try
                        Dim infFilename As String = System.IO.Path.ChangeExtension(My.Application.MyriadDatabase.Media.GetItemFilename(cartNumber, AudioFormat.FormatTypeEnum.MPEGAudio), "inf")
                        If System.IO.File.Exists(infFilename) Then
                            MyriadAudioWall4.FillMediaFromInfFile(infFilename, v6Item)
                        End If
                    Catch ex As Exception
                        'Do nothing
                    End Try
                    ' On a failed write the user chooses. Yes continues with the next cart without
                    ' counting this one. No ends the import, reports the count so far, marks the
                    ' action failed, logs a "cancelledAfterWriteMediaFail" event and returns -1.
                    If Not myriadDatabase.Media.WriteItem(v6Item, MediaItemAdditionalInfoEnum.All, MyriadMedia.WriteMediaItemFlags.None) Then
                        Dim failedToWriteMessage As String = $"Cart '{v6Item}' could not be saved into the v6 Database"
                        If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.TriggerProgressCallback(failedToWriteMessage)
                        If System.Windows.MessageBox.Show(String.Format(failedToWriteMessage & ControlChars.NewLine & ControlChars.NewLine & "Do you want to continue?", v6Item.ToString), ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                            If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.TriggerProgressCallback($"{successCount.ToString} cart(s) were successfully imported")
                            If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Failed
                            metricsEventProperties.Add("result", 0)
                            _Metrics.TrackEvent("ImportFromv4", Metrics.GetPropertiesFromPairsArray("failReason", "cancelledAfterWriteMediaFail"), metricsEventProperties)

                            Return -1
                        End If
                    Else
                        successCount += 1
                    End If
                End If
                ' Thumbnail paths come from the legacy item's image list, not from the existing v6
                ' record. The v6 filename for each is generated before CreateItemImageThumbnails
                ' writes it.
                If processThumbnails Then
                    Dim imageCount As Integer = v6Item.ImageLocations.Count
                    ' The loop index is 1-based because it is passed as the image number to
                    ' GetMediaItemImageFilename, and the list access subtracts 1. Two images
                    ' therefore produce image numbers 1 and 2 from list entries 0 and 1.
                    For imageIndex As Integer = 1 To imageCount
                        Dim item As MediaImage = v6Item.ImageLocations(imageIndex - 1)
                        item.SmallThumbnailLocation = myriadDatabase.Media.GetMediaItemImageFilename(v6Item.MediaId, DataLocations.LocationTypeEnum.PrimaryLocation, imageIndex, MediaImage.ImageTypeEnum.ThumbSmall)
                        item.MediumThumbnailLocation = myriadDatabase.Media.GetMediaItemImageFilename(v6Item.MediaId, DataLocations.LocationTypeEnum.PrimaryLocation, imageIndex, MediaImage.ImageTypeEnum.ThumbMedium)
                        myriadDatabase.Media.CreateItemImageThumbnails(item)
                    Next
                End If
            End If


        Next
        ' Reached both when every cart has been processed and when cancellation left the loop
        ' early. In either case successCount counts only the carts written.
        If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
        If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.TriggerProgressCallback($"{successCount.ToString} cart(s) were imported")

        ' The duration metric and the "ImportFromv4" event with result 1 and cartCount are sent
        ' only on this path, not on the -1 abort path.
        swAll.Stop()
        _Metrics.TrackMetric("ImportFromv4Duration", swAll.ElapsedMilliseconds, Nothing)
        metricsEventProperties.Add("result", 1)
        metricsEventProperties.Add("cartCount", successCount)
        _Metrics.TrackEvent("ImportFromv4", Nothing, metricsEventProperties)

        Return successCount

    End Function

    ''' <summary>
    ''' Creates one station attribute per legacy category from Audwall.ini and returns True only if
    ''' at least one was written. It needs _CategoriesEnabled and _AudwallIniFile, which are set by
    ''' PromptForDataSourceAsync and CheckForUpgradeIssues. If those have not run,
    ''' _CategoriesEnabled is False and the method returns False straight away.
    ''' </summary>
    Public Overrides Async Function ImportAttributeNamesAsync(parentWindow As Window, sourceBase As ImportDataSourceInfoBase) As Task(Of Boolean)
        Dim swCategories = Stopwatch.StartNew
        Dim metricsEventProperties As New Dictionary(Of String, Double)
        If Not _CategoriesEnabled Then
            ' The information box is suppressed in command-line silent mode, but the failure
            ' metric is still recorded.
            If Not My.Application.CmdLineSilent Then MessageBox.Show("Categories will not be imported because they have been disabled on the Myriad v4 AudioWall", ___BRGeneral.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)

            metricsEventProperties.Add("result", 0)
            _Metrics.TrackEvent("ImportLegacyCategories", Metrics.GetPropertiesFromPairsArray("failReason", "audioWallCategoriesDisabled"), metricsEventProperties)
            Return False
        End If
        If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.AddAction("Importing AudioWall categories:")
        Dim iniFile As New cINIFile(_AudwallIniFile)
        Dim sectionName As String = "Categories"
        Dim keyName As String = "MaximumNumberCategories"
        ' The configured count is clamped to the range 1 to 64. A value of 0 or below, or a
        ' missing key, becomes 64, and so does 100.
        Dim maxNumberCategories As Integer = iniFile.ReadInteger(sectionName, keyName, MV40_NUMBER_CATS_OR_TYPES)

        If maxNumberCategories <= 0 Then maxNumberCategories = MV40_NUMBER_CATS_OR_TYPES
        If maxNumberCategories > MV40_NUMBER_CATS_OR_TYPES Then maxNumberCategories = MV40_NUMBER_CATS_OR_TYPES
        ' Category names are read from this section, not from "Categories", which only supplies
        ' the count.
        sectionName = "CategoryInfo7"
        Dim lines = iniFile.ReadSectionAsStringArray(sectionName)
        Dim catCount As Integer = 0


        For categoryIndex As Integer = 1 To maxNumberCategories
            ' Progress is reported before each category. Index 1 of 64 shows 0 and index 33 shows
            ' 50.
            If sourceBase.Progress IsNot Nothing Then sourceBase.Progress.CurrentActionProgress = (categoryIndex - 1) / maxNumberCategories * 100
            ' The closing parenthesis in the prefix keeps "Category(1)" from matching
            ' "Category(10)=…", so each index finds only its own line. A missing line is skipped.
            Dim line As String = lines.FirstOrDefault(Function(s As String) s.StartsWith($"Category({ToInvariantString(categoryIndex)})", StringComparison.InvariantCultureIgnoreCase))
            If String.IsNullOrEmpty(line) Then Continue For
            ' Skips lines with no '=' and lines whose '=' is the first character, which would
            ' leave no key.
            If line.IndexOf("="c) <= 0 Then Continue For
            Dim value As String = line.Substring(line.IndexOf("="c) + 1).Trim
            If String.IsNullOrWhiteSpace(value) Then Continue For
            ' The first '|'-separated part becomes the attribute name and the rest become aliases.
            ' For example, "Category(3)=Rock|Classic Rock" gives an attribute at index 3 named
            ' "Rock" with the alias "Classic Rock".
            Dim categories As String() = value.Split("|"c)
            Dim attribute As New StationAttribute(0, Galdelio.MyriadCore6.MyriadItemTypes.MediaItem, Galdelio.MyriadMediaEngineCore6.AttributeTypeInfo.AttributesTypeEnum.stationattribute_songsourcelibrary, categoryIndex, categories.FirstOrDefault)
            ' Colours come from the default for each index, because the ini line holds no colour.
            attribute.BackColor = MyriadDatabaseCore6.MyriadDatabase.GetAttributeDefaultColor(MyriadCore6.MyriadItemTypes.MediaItem, Galdelio.MyriadMediaEngineCore6.AttributeTypeInfo.AttributesTypeEnum.stationattribute_songsourcelibrary, categoryIndex)
            If categories.Length > 1 Then attribute.Aliases.AddRange(categories.Skip(1))
            ' Failed writes are not reported; they only leave catCount lower.
            If My.Application.MyriadDatabase.WriteStationAttribute(attribute, False) Then catCount += 1

        Next
        ' Reloads the cached attributes after all writes, so the import that follows sees the new
        ' categories.
        Await My.Application.MyriadDatabase.CacheAllStationAttributesAsync
        If sourceBase.Progress IsNot Nothing Then
            sourceBase.Progress.CurrentActionProgress = 100
            sourceBase.Progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
        End If
        swCategories.Stop()
        _Metrics.TrackMetric("ImportLegacyCategoriesDuration", swCategories.ElapsedMilliseconds, Nothing)
        metricsEventProperties.Add("result", 1)
        metricsEventProperties.Add("categoryCount", catCount)
        _Metrics.TrackEvent("ImportLegacyCategories", Nothing, metricsEventProperties)

        Return catCount <> 0

    End Function

    ''' <summary>
    ''' Upper bound for the legacy category count, and the fallback when the ini value is missing or
    ''' out of range.
    ''' </summary>
    Public Const MV40_NUMBER_CATS_OR_TYPES As Integer = 64

    ''' <summary>
    ''' Backing field for LastCartNumber. CheckForUpgradeIssues sets it from the ini "NoCarts" key,
    ''' and ImportMediaItemsAsync uses it as the default end of the range.
    ''' </summary>
    Dim _LastCartNumber As Integer
    Public Property LastCartNumber As Integer
        Get
            Return _LastCartNumber
        End Get
        Private Set(value As Integer)
            ' Setting an equal value does nothing.
            If _LastCartNumber.Equals(value) Then Return
            _LastCartNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Holds readable problems found by CheckForUpgradeIssues. It is cleared at the start of each
    ''' check, so an empty collection after a check means no issues were found.
    ''' </summary>
    Private _UpgradeIssues As New ObjectModel.ObservableCollection(Of String)

    ''' <summary>
    ''' Reads Audwall.ini to list problems that block or limit the import, and sets LastCartNumber
    ''' and _CategoriesEnabled for the import methods. _AudwallIniFile must be set first;
    ''' PromptForDataSourceAsync does this before calling it.
    ''' </summary>
    Public Sub CheckForUpgradeIssues()
        ' The Using block disposes the WaitCursor on every exit, including the early Return when
        ' the ini file is missing.
        Using New WaitCursor
            _UpgradeIssues.Clear()
            ' Ensure that the Ini file exists
            If Not System.IO.File.Exists(_AudwallIniFile) Then
                _UpgradeIssues.Add("The v4 AudioWall settings file (Audwall.ini) could not be found in '" & _AudwallIniFile & "'")
                ' This early return leaves LastCartNumber and _CategoriesEnabled unchanged, and no
                ' metrics event is sent.
                Return
            End If

            Dim metricsEventProperties As New Dictionary(Of String, String)
            Dim metricsEventMetrics As New Dictionary(Of String, Double)

            Dim iniFile As New cINIFile(_AudwallIniFile)
            ' A missing "NoCarts" key gives 9999 carts, which then becomes the end of an
            ' entire-AudioWall import.
            LastCartNumber = iniFile.ReadInteger("AudioWall", "NoCarts", 9999)
            Dim useIndividualFiles As Boolean = iniFile.ReadBoolean("AudioWall", "UseIndividualCartListFiles", False)

            'Report an upgrade issue if AW is running in Extended mode 
            If iniFile.ReadBoolean("AudioWall", "StoreAWExtendedMode", False) Then
                _UpgradeIssues.Add("The v4 AudioWall is configured to use the 'Extended' mode which is not supported for import into Myriad v6")
            End If
            ' Defaults to True when the key is absent. ReadLegacyCartAsMedia and
            ' ImportAttributeNamesAsync both read this flag.
            _CategoriesEnabled = iniFile.ReadBoolean("Categories", "CategoriesEnabled", True)

            ' The Booleans go into a Double dictionary through VB's implicit conversion, which
            ' turns True into -1 and False into 0.
            metricsEventMetrics.Add("useIndividualCartListFiles", useIndividualFiles)
            metricsEventMetrics.Add("categoriesEnabled", _CategoriesEnabled)
            If Not useIndividualFiles Then
                _UpgradeIssues.Add("The v4 AudioWall is not set to 'Store each Cart's information in an individual File'")
            End If
            ' The result is 1 only when no issue was added, which covers both the Extended-mode
            ' check and the individual-files check.
            metricsEventMetrics.Add("result", If(_UpgradeIssues.Count = 0, 1, 0))
            _Metrics.TrackEvent("CheckForUpgradeIssues", metricsEventProperties, metricsEventMetrics)
        End Using
    End Sub

    Public ReadOnly Property UpgradeIssues As ObjectModel.ObservableCollection(Of String)
        Get
            Return _UpgradeIssues
        End Get
    End Property

    Private _AudwallIniFile As String
    Private _CategoriesEnabled As Boolean
    ''' <summary>
    ''' Builds a MediaItem from the legacy files for one cart: .lst for the main data, numbered
    ''' image files, .txt for notes and .dab for trivia. It returns Nothing when the cart cannot be
    ''' used, and does not write to the database.
    ''' </summary>
    Public Function ReadLegacyCartAsMedia(cartNumber As Integer) As MediaItem
        Dim baseFilename As String = My.Application.MyriadDatabase.Media.GetMediaItemBaseFilename(cartNumber, DataLocations.LocationTypeEnum.PrimaryLocation)
        If baseFilename = "" Then Return Nothing ' Returns a blank string if unable to open this media ID.

        'Open the legacy cart file
        Dim cart As MyriadAudioWall4.CRT_FILE_EX_V4 = MyriadAudioWall4.GetCartFromFile(baseFilename & ".lst")
        Dim v6Item As New MediaItem

        ' With categories disabled on the AudioWall, both category fields are cleared before
        ' filling, so no category reference is carried into v6.
        If Not _CategoriesEnabled Then
            cart.CategoryNumber = 0
            cart.Classic.CategoryNumber = 0
        End If
        ' Fill the media object.
        If MyriadAudioWall4.FillMediaFromCart(cart, v6Item, True) = False Then Return Nothing
        ' A negative total file length marks a cart with no usable audio, so it is dropped after
        ' being filled.
        If cart.Classic.TotalFileLength < 0 Then
            Return Nothing
        Else
            With v6Item
                .MediaId = cartNumber
                ' The media location uses the cart's own legacy file type, whereas the .inf lookup
                ' in ImportMediaItemsAsync always uses the MPEG audio filename.
                .MediaLocation = My.Application.MyriadDatabase.Media.GetItemFilename(cartNumber, cart.Classic.FileType)
                .ContentType = MediaContentTypesEnum.Audio
                .CheckContentExists()

                ' Images
                Dim images As New List(Of MediaImage)
                ' Image files are probed in order and the scan stops at the first missing number,
                ' capped at 100. If images 1, 2 and 4 exist, only 1 and 2 are kept.
                For index As Integer = 1 To 100
                    Dim file As String = My.Application.MyriadDatabase.Media.GetMediaItemImageFilename(cartNumber, DataLocations.LocationTypeEnum.PrimaryLocation, index, MediaImage.ImageTypeEnum.ItemImage)

                    If System.IO.File.Exists(file) Then
                        Dim thumb As String = My.Application.MyriadDatabase.Media.GetMediaItemImageFilename(cartNumber, DataLocations.LocationTypeEnum.PrimaryLocation, index, MediaImage.ImageTypeEnum.ThumbSmall)
                        ' Only the small thumbnail path is set here; ImportMediaItemsAsync later
                        ' sets both thumbnail paths when it builds thumbnails.
                        images.Add(New MediaImage With {.Location = file, .SmallThumbnailLocation = thumb})
                    Else
                        Exit For
                    End If
                Next
                ' The image list is left untouched when no image exists, so an empty list is never
                ' set.
                If images.Count > 0 Then .SetImageLocations(images)

                ' Notes (Comments)
                Try
                    Dim notesFilename As String = baseFilename & ".txt"
                    If System.IO.File.Exists(notesFilename) = True Then
                        Dim notes As String = My.Computer.FileSystem.ReadAllText(notesFilename)
                        ' Comparing a string with "" using > is True for any non-empty text, so an
                        ' empty notes file adds no note.
                        If notes > "" Then
                            .Notes.Add(New MediaNote(notes))
                            .HasNotes = True
                        End If
                    End If
                Catch ex As Exception

                End Try

                ' Trivia (DAB info)
                Try
                    Dim triviaFilename As String = baseFilename & ".dab"
                    If System.IO.File.Exists(triviaFilename) Then
                        Dim trivia As String = My.Computer.FileSystem.ReadAllText(triviaFilename)
                        If trivia > "" Then
                            ' Trivia is stored as a separate note of the info type, alongside any
                            ' plain note from the .txt file.
                            .Notes.Add(New MediaNote(trivia, NoteType.NotesTypeEnum.NotesInfo))
                            .HasNotes = True
                        End If
                    End If
                Catch ex As Exception

                End Try

            End With
        End If

        Return v6Item

    End Function

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies the legacy Settings table into the shared station settings of station 0, then saves
    ''' the database settings. It returns False when an argument is missing, the table is absent or
    ''' empty, or the read fails. Otherwise it returns the result of the save.
    ''' </summary>
    Public Async Function ImportDatabaseSettingsAsync(dbConnectionv4 As SqlConnection, myriadDatabase As MyriadDatabase) As Task(Of Boolean)
        ___BRDebug.EnterMethod2(DebugMode.Standard, "")
        If dbConnectionv4 Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Standard, "no dbConnectionv4 object")
            Return False
        End If
        If myriadDatabase Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Standard, "no myriadDatabase object")
            Return False
        End If
        Dim dt As DataTable

        If Not DatabaseMethods.CheckTableExists(dbConnectionv4, "Settings", Nothing, False) Then
            ___BRDebug.ExitMethod2(DebugMode.Standard, "db4 doesn't have a settings table")
            Return False
        End If

        Dim sw As Stopwatch = Stopwatch.StartNew

        Try
            ' Reads every settings row into memory in one query. AddWithKey also brings in the
            ' table's key schema, and each value below is then looked up by name with a typed
            ' default.
            Using adp As New SqlDataAdapter("SELECT * From Settings", dbConnectionv4)
                adp.MissingSchemaAction = MissingSchemaAction.AddWithKey
                dt = New DataTable
                adp.Fill(dt)
                If dt.Rows.Count = 0 Then
                    ___BRDebug.ExitMethod2(DebugMode.Standard, "settings table is empty")
                    Return False
                End If
            End Using

        Catch ex As SqlException
            ___BRDebug.ReportError("reading in all of the legacy Myriad v4 database settings from the connection (SqlException)", ex, False)
            ___BRDebug.ExitMethod2(DebugMode.Standard, "failed")
            Return False
        Catch ex As Exception
            ___BRDebug.ReportError("reading in all of the legacy Myriad v4 database settings from the connection (Exception)", ex, False)
            ___BRDebug.ExitMethod2(DebugMode.Standard, "failed")
            Return False
        End Try

        ' Every value below is assigned onto this settings object. A key missing from the table
        ' takes the default passed to ReadSettingFromDataTable.
        Dim settings As StationSettings = myriadDatabase.GetSharedPlayoutLog(0, False).StationSettings
        ' Now we write values from DB to object.

        ' Qae - Public Variables
        With settings.Qae
            .SweeperPosition = Val(DatabaseMethods.ReadSettingFromDataTable(Of StationSettings.SweeperPositionEnum)(dt, "QAE.SweeperMode", StationSettings.SweeperPositionEnum.ClassicFadeZone))
            .JumpToNowBeforeStarting = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.JumpHomeBeforeActivate", 0)) <> 0
            .AutoRestartDelayDuration = TimeSpan.FromSeconds(DatabaseMethods.ReadSettingFromDataTable(Of Single)(dt, "QAE.AutoRestartDelay", 10))
            ' Auto-restart is enabled only for a positive delay. The default of 10 seconds
            ' therefore enables it.
            .AutoRestartIsEnabled = .AutoRestartDelayDuration.TotalSeconds > 0

            Dim preCueDuration As Single = DatabaseMethods.ReadSettingFromDataTable(Of Single)(dt, "QAE.PreCueTime", 9999)
            ' 9999 is the default when the key is absent. In that case the pre-cue is set to 20
            ' seconds and marked not delayed; any stored value, such as 5, gives a 5-second
            ' delayed pre-cue.
            If preCueDuration.Equals(9999) Then
                .PreCueDuration = TimeSpan.FromSeconds(20)
                .PreCueIsDelayed = False
            Else
                .PreCueDuration = TimeSpan.FromSeconds(preCueDuration)
                .PreCueIsDelayed = True
            End If

            .MinimumCalculationDuration = TimeSpan.FromSeconds(DatabaseMethods.ReadSettingFromDataTable(Of Single)(dt, "QAE.CalculationTime", 15))
            ' A positive stored value is used as the fade length in seconds; zero or a negative
            ' value falls back to 4 seconds. The player fade below copies the result.
            Dim goFadeDurationSeconds As String = DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.GoFadeTime", 4)
            If Val(goFadeDurationSeconds) > 0 Then
                .GoFadeDuration = TimeSpan.FromSeconds(CType(goFadeDurationSeconds, Single))
            Else
                .GoFadeDuration = TimeSpan.FromSeconds(4)
            End If
            .FadeAudioOnLogGo = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.FadeAudioAfterNextStart", 1)) <> 0
            .FadeAudioOnPlayerPlay = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.FadeAudioOnPlayerPlay", 1)) <> 0
            .PlayerFadeDuration = .GoFadeDuration
        End With

        ' Qae - Autotrim Variables
        With settings.AutoTrim
            .MaxTrimLastItemDuration = TimeSpan.FromSeconds(DatabaseMethods.ReadSettingFromDataTable(Of Single)(dt, "QAE.MaxFadeTime", 0))
            .MaxTrimEachItemDuration = TimeSpan.FromSeconds(DatabaseMethods.ReadSettingFromDataTable(Of Single)(dt, "QAE.EachFadeTime", 10))

            If .MaxTrimLastItemDuration.TotalSeconds > 0 Then
                .MaxTrimLastItemIsEnabled = True
                .MaxTrimEachItemDuration = TimeSpan.FromSeconds(10)
            Else
                ' With no last-item trim time stored, the feature is off and the duration is set
                ' to 90 seconds.
                .MaxTrimLastItemIsEnabled = False
                .MaxTrimLastItemDuration = TimeSpan.FromSeconds(90)
            End If

            Dim audioFadeDurationSeconds As String = DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.AudioNormalFade", 4)
            If Val(audioFadeDurationSeconds) > 0 Then
                .AudioNormalFadeDuration = TimeSpan.FromSeconds(CType(audioFadeDurationSeconds, Single))
            Else
                .AudioNormalFadeDuration = TimeSpan.FromSeconds(4)
            End If
            ' Both flags below only move away from the existing setting when the legacy value asks
            ' for it. A zero "AllowAllItemsToBeFaded" leaves the fade mode unchanged, and
            ' "ForceFadeLastItem" can only clear its flag.
            If Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.AllowAllItemsToBeFaded", 0)) <> 0 Then
                .AutoTrimAllowFadeMode = StationSettings.AutoTrimAllowFadeModeEnum.FadeableAndFinalProgram
            End If
            If Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.ForceFadeLastItem", 1)) = 0 Then
                .ForceFadeLastItemBeforeHourEnd = False
            End If
            .AutoTrimRules = Val(DatabaseMethods.ReadSettingFromDataTable(Of StationSettings.AutoTrimRulesEnum)(dt, "QAE.FadeAudioRules", StationSettings.AutoTrimRulesEnum.Slowest))
            .AllowFadeItemsPreVoiceLinks = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.AllowFadeItemsPreVoiceLinks", 1)) <> 0
            ' Non-song items follow the same pre-voice-link fade rule as all items.
            .AllowFadeNonSongItemsPreVoiceLinks = .AllowFadeItemsPreVoiceLinks
        End With

        With settings.Split
            .SendDumpOnGo = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "STS.SendKillOnSplitItemGo", 1)) <> 0
            .WaitUntilComplete = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "STS.WaitSplitReturn", 1)) <> 0
            .NumberHoursToQuery = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.NumberHoursToQuery", 2))
            .FlagDiscrepancyDuration = TimeSpan.FromSeconds(DatabaseMethods.ReadSettingFromDataTable(Of Single)(dt, "OnAir.FlagSecondsDiscrepancy", 0.5))
            Dim computerAddress As String = DatabaseMethods.ReadSettingFromDataTable(dt, "OnAir.ComputerAddress", "")
            If computerAddress > "" And DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.ComputerPort", 0) = 0 Then
                .ComputerAddress = computerAddress
                .IsEnabled = True
            End If
        End With

        With settings.LogEditing
            .NewItemsStopAtEnd = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.NewItemsStopAtEnd", 0)) <> 0
        End With


        With settings.LogDisplay
            .DisplayTimingFromLog = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.DisplayLogTimes", 0)) <> 0
            .PreferMediaItemTitles = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.DisplayPreferHDTitles", 0)) <> 0
            .DisplayReferenceTimes = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.DisplaySchTimes", 0)) <> 0
            .UseColorsFromMediaItems = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.UseColoursFromHDItems", 0)) <> 0
            ' The stored name is lower-cased before matching, and any value other than euro,
            ' dollar or japaneseyen, including the default, becomes the pound symbol.
            Select Case DatabaseMethods.ReadSettingFromDataTable(dt, "Log.AdvertsSymbol", "pound").ToLower
                Case "euro"
                    .AdvertsSymbol = Common6.CurrencyEnum.EuroSymbol
                Case "dollar"
                    .AdvertsSymbol = Common6.CurrencyEnum.DollarSymbol
                Case "japaneseyen"
                    .AdvertsSymbol = Common6.CurrencyEnum.JapaneseYen
                Case Else
                    .AdvertsSymbol = Common6.CurrencyEnum.PoundSymbol
            End Select
        End With
        Dim itemsBackColor As Color
        ' One background colour, read once, is shared by the jingle, cart-link, live-news, native
        ' live-news, note and command item types below.
        HelperWpf.SetToOaColor(itemsBackColor, Val(DatabaseMethods.ReadSettingFromDataTable(dt, "Log.HDItemsColour", ToInvariantString(&HCFFFCF))))

        With settings.GetMyriadItemTypeDetails(MyriadItemTypes.Jingle)

            .CustomLightColors = False
            .BackColorLight = itemsBackColor
            .AutoTrimmable = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.HDItemsFadeable", 0)) <> 0
            .OcpSendIfCurrent = DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowHDItemsNow", 1) <> 0
            .OcpSendIfNext = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowHDItemsNext", 0)) <> 0
        End With
        With settings.GetMyriadItemTypeDetails(MyriadItemTypes.CartLink)
            .CustomLightColors = False
            .BackColorLight = itemsBackColor
            .AutoTrimmable = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.LinksFadeable", 0)) <> 0
            .OcpSendIfCurrent = DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowLinksNow", 0) <> 0
            .OcpSendIfNext = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowLinksNext", 0)) <> 0
        End With
        ' Kept in a variable because the native live-news type below copies its now and next
        ' flags; this block must stay before that one.
        Dim liveNewsSettings As MyriadItemTypeDetailsClass = settings.GetMyriadItemTypeDetails(MyriadItemTypes.LiveNewsStream)
        With liveNewsSettings
            .CustomLightColors = False
            .BackColorLight = itemsBackColor
            .OcpSendIfCurrent = DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowNewsNow", 0) <> 0
            .OcpSendIfNext = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowNewsNext", 0)) <> 0
        End With
        With settings.GetMyriadItemTypeDetails(MyriadItemTypes.NativeLiveNewsStream)
            .CustomLightColors = False
            .BackColorLight = itemsBackColor
            .OcpSendIfCurrent = liveNewsSettings.OcpSendIfCurrent
            .OcpSendIfNext = liveNewsSettings.OcpSendIfNext
        End With
        settings.GetMyriadItemTypeDetails(MyriadItemTypes.Note).BackColorLight = itemsBackColor
        settings.GetMyriadItemTypeDetails(MyriadItemTypes.Command).BackColorLight = itemsBackColor

        With settings.GetMyriadItemTypeDetails(MyriadItemTypes.VoiceLink)
            .CustomLightColors = False
            ' The current colour is copied into a local, passed to SetToOaColor, and then assigned
            ' back to the property.
            Dim backColor As Color = .BackColorLight
            HelperWpf.SetToOaColor(backColor, Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.VoiceLinksColour", &HFFFFFF)))
            .BackColorLight = backColor
            .OcpSendIfCurrent = DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowVoiceLinksNow", 0) <> 0
            .OcpSendIfNext = DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowVoiceLinksNext", 0) <> 0
        End With

        ' Kept in a variable because the analogue cart type below copies this back colour, so this
        ' block must run first.
        Dim legacyAdvertsSettings As MyriadItemTypeDetailsClass = settings.GetMyriadItemTypeDetails(MyriadItemTypes.AnalogueAudio)
        With legacyAdvertsSettings
            .CustomLightColors = False
            HelperWpf.SetToOaColor(.BackColorLight, Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.AdvertsColour", &HC0FFFF)))
            .AutoTrimmable = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.AdvertsFadeable", 0)) <> 0
            .OcpSendIfCurrent = DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowAdvertsNow", 1) <> 0
            .OcpSendIfNext = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowAdvertsNext", 0)) <> 0
        End With
        With settings.GetMyriadItemTypeDetails(MyriadItemTypes.AnalogueCart)
            .CustomLightColors = False
            .BackColorLight = legacyAdvertsSettings.BackColorLight
        End With

        With settings.GetMyriadItemTypeDetails(MyriadItemTypes.MediaItem)
            .CustomLightColors = False
            HelperWpf.SetToOaColor(.BackColorLight, Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.SongsColour", &HB4B4FA)))
            .AutoTrimmable = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "QAE.SongsFadeable", 1)) <> 0
            .OcpSendIfCurrent = DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowSongsNow", 1) <> 0
            .OcpSendIfNext = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowSongsNext", 1)) <> 0
        End With

        ' The timeline and cart-command types share this one colour.
        Dim commandsBackColor As Color
        HelperWpf.SetToOaColor(commandsBackColor, Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.CommandsColour", &HEBBDBD)))
        With settings.GetMyriadItemTypeDetails(MyriadItemTypes.Timeline)
            .CustomLightColors = False
            .BackColorLight = commandsBackColor
        End With
        With settings.GetMyriadItemTypeDetails(MyriadItemTypes.CartCommand)
            .CustomLightColors = False
            .BackColorLight = commandsBackColor
        End With

        With settings.GetMyriadItemTypeDetails(MyriadItemTypes.Hour)
            .CustomLightColors = False
            HelperWpf.SetToOaColor(.BackColorLight, Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.HoursColour", &HEBBDBD)))
        End With
        With settings.GetMyriadItemTypeDetails(MyriadItemTypes.Script)
            .CustomLightColors = False
            HelperWpf.SetToOaColor(.BackColorLight, Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.ScriptsColour", &HEBBDBD)))
        End With

        ' Qae - Remove Variables
        With settings.Scheduling
            .RemoveLogEntriesAfterDays = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.RemoveEntriesAfterDays", 90))
            ' Removal of log entries is enabled only for a positive day count, and the default of
            ' 90 enables it.
            .RemoveLogEntriesIsEnabled = .RemoveLogEntriesAfterDays > 0
            .ReportLogUnderrunningThreshold = TimeSpan.FromSeconds(Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Log.ReportUnderrunningThreshold", 3600)))
        End With
        With settings.NowPlaying
            .AllowManualUpdate = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.AllowManualUpdate", 0)) <> 0
            .SendNextItemsCount = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "OnAir.OnAirShowNextItemsCount", 1))
        End With
        With settings.SegueEditor
            .NormaliseNewLinks = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Segue.NewVoiceLinksNormalise", 0)) > 0
            .SetNewLinksToBeKilledAfterDays = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Segue.NewVoiceLinksKillDate", 0))
            ' The enable flag is taken from the stored days before a zero is replaced with 90. A
            ' stored 0 therefore gives disabled with 90 days, and 30 gives enabled with 30 days.
            .SetNewLinksToBeKilled = .SetNewLinksToBeKilledAfterDays > 0
            If .SetNewLinksToBeKilledAfterDays = 0 Then .SetNewLinksToBeKilledAfterDays = 90
        End With
        With settings.MainLogs
            .FirstFilePath = Trim(DatabaseMethods.ReadSettingFromDataTable(dt, "MusicLog.LogPath", ""))
            ' Log import is enabled only when a trimmed path is present.
            .IsImportEnabled = .FirstFilePath > ""
            .FilenameFormat = Trim(DatabaseMethods.ReadSettingFromDataTable(dt, "MusicLog.FilenameFormat", "yyMMdd"))
            ' The case-sensitive Replace turns every lowercase "m" into "M", so a legacy "yymmdd"
            ' becomes "yyMMdd", where .NET date formats read "M" as month rather than minute.
            .FilenameFormat = Replace(.FilenameFormat, "m", "M")
            .Prefix = Trim(DatabaseMethods.ReadSettingFromDataTable(dt, "MusicLog.FilenamePrefix", "MY"))
            ' By default, suffix ".log"
            .Suffix = Trim(DatabaseMethods.ReadSettingFromDataTable(dt, "MusicLog.FilenameSuffix", ".log"))
        End With
        With settings.AdvertLogs
            .FirstFilePath = Trim(DatabaseMethods.ReadSettingFromDataTable(dt, "AdvertsLog.LogPath", ""))
            .IsImportEnabled = .FirstFilePath > ""
            .FilenameFormat = Trim(DatabaseMethods.ReadSettingFromDataTable(dt, "AdvertsLog.FilenameFormat", "yyMMdd"))
            .FilenameFormat = Replace(.FilenameFormat, "m", "M")
            ' By default, no prefix.
            .Prefix = Trim(DatabaseMethods.ReadSettingFromDataTable(dt, "AdvertsLog.FilenamePrefix", ""))
            ' By default, suffix ".log"
            .Suffix = Trim(DatabaseMethods.ReadSettingFromDataTable(dt, "AdvertsLog.FilenameSuffix", ".log"))
            .RelatedSuffix = Trim(DatabaseMethods.ReadSettingFromDataTable(dt, "AdvertsLog.RecFilenameSuffix", ".rec"))
        End With

        ' hook parameters.
        With settings.AutoHooks
            With .Defaults
                .StartMediaId = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.StartHDReference", 0))
                .SeparatorMediaId = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.SeparatorHDReference", 0))
                .EndMediaId = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.EndHDReference", 0))
                .AlternateMediaId = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.AltHDReference", 0))
                .NumberItems = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.NumberItems", 3))
                .NumberHours = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.NumberHours", 1))
                .SelectionMode = Val(DatabaseMethods.ReadSettingFromDataTable(Of AutoHookParams.SelectionModeEnum)(dt, "Hooks.ItemSelection", AutoHookParams.SelectionModeEnum.Random))
                .StopAtNextHook = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.StopAtNextHook", 1)) <> 0
            End With
            .IncludeAdverts = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.Adverts", 0)) <> 0
            .IncludeMediaItems = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.HDItems", 0)) <> 0
            .IncludeLinks = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.Links", 0)) <> 0
            .IncludeSongs = Val(DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Hooks.Songs", 1)) <> 0
            ' News is always excluded from hooks, since no legacy key is read for it.
            .IncludeNews = False
        End With

        With settings.Library
            .ItemHistoryDisplayDays = DatabaseMethods.ReadSettingFromDataTable(Of Integer)(dt, "Library.ItemHistoryDayRange", 28)
        End With

        Dim methodAction As String = "Saving DB Settings"
        ___BRDebug.Append(methodAction)
        ' The save uses myriadDatabase.DatabaseSettings. The metric records 1 only when a result
        ' was returned and it is True; a Nothing result counts as 0.
        Dim result As BooleanResult = Await DbCoreShared.WriteDatabaseSettingsAsync(myriadDatabase, myriadDatabase.DatabaseSettings)
        sw.Stop()
        _Metrics.TrackMetric("ImportDatabaseSettingsDuration", sw.ElapsedMilliseconds, Nothing)
        Dim metricsEventProperties As New Dictionary(Of String, Double)
        metricsEventProperties.Add("result", If(If(result?.Result, False), 1, 0))

        _Metrics.TrackEvent("ImportDatabaseSettings", Nothing, metricsEventProperties)
        ___BRDebug.ExitMethod2(DebugMode.Standard, "")
        Return result?.Result
    End Function

#Region "Import Configuration"

    ''' <summary>
    ''' Points this instance at the Audwall.ini file in the media folder for item 1 and runs
    ''' CheckForUpgradeIssues, so LastCartNumber, the categories flag and UpgradeIssues are ready
    ''' before any import. The returned source info has no database name or connection settings.
    ''' </summary>
    Public Overrides Async Function PromptForDataSourceAsync(parentWindow As Window, silentMode As Boolean) As Task(Of ImportDataSourceInfoBase)
        Dim sourceData = New ImportDataSourceInfoMyriad4
        ___BRDebug.EnterMethod2(DebugMode.Standard, "")
        ' Task.Yield returns control to the caller before the file checks run, so the rest of the
        ' method continues asynchronously.
        Await Task.Yield()
        ' Legacy settings
        Dim methodName As String
        methodName = "Loading legacy settings"
        ___BRDebug.Append(methodName)
        Try
            Dim mediaFolder = My.Application.MyriadDatabase.FileLocations.GetMediaItemBaseLocation(1, DataLocations.LocationTypeEnum.PrimaryLocation)
            _AudwallIniFile = System.IO.Path.Combine(mediaFolder, "Audwall.ini")

            CheckForUpgradeIssues()
            ' Any issues found are in UpgradeIssues; the source is returned whether or not the
            ' list is empty.
            Return sourceData
        Catch ex As Exception
            Dim messageBuilder As New Text.StringBuilder($"The {My.Application.Info.Title} could not read the settings and basic information from your Myriad v4 System." & ControlChars.NewLine)
            messageBuilder.AppendLine()
            messageBuilder.AppendLine("This is usually because there are no Myriad v4 products installed/configured on this PC.")
            messageBuilder.AppendLine()
            messageBuilder.AppendLine("Would you like to be taken the website to download the latest version of Myriad Playout v4?")
            If MessageBox.Show(messageBuilder.ToString, ___BRGeneral.GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                Const webSiteFor40Download As String = "http://downloads.example/playout-v4"
                Try
                    Process.Start(webSiteFor40Download)
                Catch ex2 As Exception
                    ___BRDebug.ReportError("launching your web browser", ex2, False)
                End Try
            End If

            methodName = "failed to create Legacy Playout Objects"
            ___BRDebug.ExitMethod(methodName)
            Return Nothing
        End Try
    End Function
#End Region

End Class
