Imports System.IO
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' Reads an ENCO DAD database folder (CUTS.DBF, GROUPS.DBF, and each cut's audio file named
    ''' after its cut number) and imports its groups and cuts into a Myriad database.
    ''' </summary>
    Public Class EncoDADDatabase
        Public ReadOnly Property Folder As String
        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public Property Groups As New List(Of EncoDADGroup)
        ''' <summary>
        ''' The Song Category each group imports as, in group order (a category of the same name,
        ''' else a new one); filled by ReadGroups when Nothing.
        ''' </summary>
        Public Property StationAttributes As List(Of StationAttribute)
        ''' <summary>
        ''' Maps each GROUP code, ignoring case, to its category. Only ReadGroups fills it, and only
        ''' while building StationAttributes. If a caller assigns StationAttributes first, the map
        ''' stays empty and CreateImportParams adds no category.
        ''' </summary>
        Private ReadOnly _GroupAttributes As New Dictionary(Of String, StationAttribute)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(folder As String, myriadDatabase As MyriadDatabase)
            Me.Folder = folder
            Me.MyriadDatabase = myriadDatabase
        End Sub

        Private Function TablePath(name As String) As String
            ' Finds the table whatever the case of its file name. When the table is absent, the
            ' plain combined path is returned, and opening it fails.
            Return If(Directory.EnumerateFiles(Folder).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), name, StringComparison.OrdinalIgnoreCase)), Path.Combine(Folder, name))
        End Function

        ''' <summary>Reads GROUPS.DBF into Groups.</summary>
        Public Function ReadGroups() As List(Of EncoDADGroup)
            ' A missing GROUP column makes the indexer throw KeyNotFoundException. A missing
            ' DESCRIPT column gives an empty description.
            Groups = DbfTable.ReadRows(TablePath("GROUPS.DBF")).Select(Function(r) New EncoDADGroup With {
                .GROUP = CStr(r("GROUP")),
                .DESCRIPT = If(r.ContainsKey("DESCRIPT"), CStr(r("DESCRIPT")), "")}).ToList
            ' Categories are built only once. A later ReadGroups refreshes Groups but keeps the
            ' earlier StationAttributes, and it needs a database to match against.
            If StationAttributes Is Nothing AndAlso MyriadDatabase IsNot Nothing Then
                StationAttributes = New List(Of StationAttribute)
                _GroupAttributes.Clear()
                Dim nextNumber = NextAttributeNumber(MyriadDatabase, MediaItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Category)
                For Each group In Groups
                    Dim name = If(String.IsNullOrWhiteSpace(group.DESCRIPT), group.GROUP, group.DESCRIPT)
                    ' A group matches an existing station 0 song category whose description equals
                    ' the name, ignoring case.
                    Dim attribute = MyriadDatabase.StationsAttributes(0).FirstOrDefault(Function(a) a.ItemType = MediaItemTypes.Song AndAlso a.AttributeType = AttributeTypeInfo.AttributesTypeEnum.Category AndAlso String.Equals(a.Description, name, StringComparison.OrdinalIgnoreCase))
                    If attribute Is Nothing Then
                        ' New categories are numbered in turn and are not written here;
                        ' ImportAttributeNamesAsync writes them. For example, with nextNumber at
                        ' 5, new groups B and C get 5 and 6, while a group matching an existing
                        ' category takes no number.
                        attribute = New StationAttribute(0, MediaItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Category, nextNumber, name) With {.BackColor = MyriadDatabase.GetAttributeDefaultColor(MediaItemTypes.Song, AttributeTypeInfo.AttributesTypeEnum.Category, nextNumber)}
                        nextNumber += 1
                    End If
                    StationAttributes.Add(attribute)
                    ' When two groups share a code, both stay in StationAttributes, but the map
                    ' keeps the later group's category.
                    _GroupAttributes(group.GROUP) = attribute
                Next
            End If
            Return Groups
        End Function

        Public Function ReadCuts() As List(Of EncoDADCut)
            ' CUT must exist as a column. Other columns that are missing read as Nothing or 0.
            Return DbfTable.ReadRows(TablePath("CUTS.DBF")).Select(Function(r) New EncoDADCut With {
                .CUT = CStr(r("CUT")),
                .TITLE = Text(r, "TITLE"),
                .ARTIST = Text(r, "ARTIST"),
                .GROUP = Text(r, "GROUP"),
                .LENGTH = Number(r, "LENGTH"),
                .INTRO = Number(r, "INTRO"),
                .EOM = Number(r, "EOM"),
                .STARTDATE = Day(r, "STARTDATE"),
                .KILLDATE = Day(r, "KILLDATE")}).ToList
        End Function

        Private Shared Function Text(row As Dictionary(Of String, Object), name As String) As String
            Dim value As Object = Nothing
            ' TryCast gives Nothing for a value that is not text, such as a number from an N
            ' field.
            Return If(row.TryGetValue(name, value), TryCast(value, String), Nothing)
        End Function

        Private Shared Function Number(row As Dictionary(Of String, Object), name As String) As Integer
            Dim value As Object = Nothing
            ' CInt rounds to the nearest integer, with halves going to the even number, so 1500.5
            ' gives 1500. Blank or missing values give 0.
            Return If(row.TryGetValue(name, value) AndAlso TypeOf value Is Double, CInt(value), 0)
        End Function

        Private Shared Function Day(row As Dictionary(Of String, Object), name As String) As Date?
            Dim value As Object = Nothing
            Return If(row.TryGetValue(name, value) AndAlso TypeOf value Is Date, CType(value, Date?), Nothing)
        End Function

        ''' <summary>The import settings of one cut.</summary>
        Public Function CreateImportParams(cut As EncoDADCut) As MyriadMedia.ImportMediaFileParams
            Dim params As New MyriadMedia.ImportMediaFileParams
            With params.Settings
                .ForceItemTitle = cut.TITLE
                If Not String.IsNullOrWhiteSpace(cut.ARTIST) Then .ForceArtistNames = New List(Of String) From {cut.ARTIST}
                ' Milliseconds. INTRO 12500 becomes a 12.5 s intro end. Zero or negative values
                ' leave the marker unforced.
                If cut.INTRO > 0 Then .ForceIntroEnd = TimeSpan.FromMilliseconds(cut.INTRO)
                If cut.EOM > 0 Then .ForceExtro = TimeSpan.FromMilliseconds(cut.EOM)
                ' The date is taken as local midnight and converted to UTC.
                If cut.STARTDATE.HasValue Then .ForceStartDateUtc = Date.SpecifyKind(cut.STARTDATE.Value, DateTimeKind.Local).ToUniversalTime
                If cut.KILLDATE.HasValue Then .ForceEndDateUtc = Date.SpecifyKind(cut.KILLDATE.Value, DateTimeKind.Local).ToUniversalTime
                .ForceItemType = MediaItemTypes.Song
                Dim attribute As StationAttribute = Nothing
                ' The category comes only from _GroupAttributes. A group code with no map entry
                ' imports the cut without a category.
                If cut.GROUP IsNot Nothing AndAlso _GroupAttributes.TryGetValue(cut.GROUP, attribute) Then .AddForceAttribute(attribute)
            End With
            Return params
        End Function

        ''' <summary>Writes the groups' categories that the database lacks.</summary>
        Public Async Function ImportAttributeNamesAsync() As Task
            If StationAttributes Is Nothing Then ReadGroups()
            Dim existing = MyriadDatabase.StationsAttributes(0)
            For Each attribute In StationAttributes
                ' Compared by item type, attribute type and number. Categories matched to existing
                ' ones in ReadGroups are therefore skipped, and only new ones are written.
                If Not existing.Any(Function(a) a.ItemType = attribute.ItemType AndAlso a.AttributeType = attribute.AttributeType AndAlso a.AttributeNumber = attribute.AttributeNumber) Then MyriadDatabase.WriteStationAttribute(attribute, True)
            Next
            ' Re-caches so that StationsAttributes includes the categories just written.
            Await MyriadDatabase.CacheAllStationAttributesAsync()
        End Function

        ''' <summary>
        ''' Imports every cut as the Media ID of its number, with its audio file: the number
        ''' imported, or -1 when there are no cuts.
        ''' </summary>
        Public Async Function ImportMediaItemsAsync(startId As Integer, endId As Integer, progress As ProgressClass, silentMode As Boolean) As Task(Of Integer)
            ' Must run before CreateImportParams so that _GroupAttributes holds the group
            ' categories.
            If StationAttributes Is Nothing Then ReadGroups()
            Dim cuts = ReadCuts()
            ' -1 tells "no cuts at all" apart from 0 cuts imported.
            If cuts.Count = 0 Then Return -1
            progress?.AddAction("Importing Enco DAD cuts")
            Dim imported = 0
            For index = 0 To cuts.Count - 1
                If progress IsNot Nothing AndAlso progress.CancellationTokenSource.IsCancellationRequested Then Exit For
                ' Val reads leading digits, so "00123" gives 123 and "12A" gives 12. "A12" gives
                ' 0, and that cut is skipped.
                Dim mediaId = CInt(Val(cuts(index).CUT))
                ' Counted only when ImportItemAsync returns True.
                If mediaId > 0 AndAlso Await ImportItemAsync(MyriadDatabase, mediaId, GetCutAudioFile(cuts(index)), CreateImportParams(cuts(index)), startId, endId) Then imported += 1
                ' With 4 cuts, the progress is 25 after the first cut and 100 after the last.
                If progress IsNot Nothing Then progress.CurrentActionProgress = 100 * (index + 1) / cuts.Count
            Next
            ' Reached both when every cut is done and when cancellation stops the loop early.
            If progress IsNot Nothing Then progress.CurrentActionSuccess = ProgressItem.SuccessEnum.Success
            Return imported
        End Function

        ''' <summary>The cut's audio file: the file in the folder named after the cut, whatever its extension.</summary>
        Public Function GetCutAudioFile(cut As EncoDADCut) As String
            ' Compares the cut text as stored, so cut "00123" needs a file named "00123" with any
            ' extension, and "123.wav" does not match. The .DBF exclusion keeps a table named like
            ' a cut from being chosen.
            Return Directory.EnumerateFiles(Folder).FirstOrDefault(Function(f) String.Equals(Path.GetFileNameWithoutExtension(f), cut.CUT, StringComparison.OrdinalIgnoreCase) AndAlso Not Path.GetExtension(f).Equals(".DBF", StringComparison.OrdinalIgnoreCase))
        End Function
    End Class
End Namespace
