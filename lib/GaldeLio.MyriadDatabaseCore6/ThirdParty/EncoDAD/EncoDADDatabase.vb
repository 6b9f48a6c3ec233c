Imports System.IO

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' Reads an ENCO DAD database folder (CUTS.DBF, GROUPS.DBF, and each cut's audio file named
    ''' after its cut number) and imports its groups and cuts into a Myriad database.
    ''' </summary>
    Public Class EncoDADDatabase
        Public ReadOnly Property Folder As String
        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public Property Groups As New List(Of EncoDADGroup)

        Public Sub New(folder As String, myriadDatabase As MyriadDatabase)
            Me.Folder = folder
            Me.MyriadDatabase = myriadDatabase
        End Sub

        Private Function TablePath(name As String) As String
            Return If(Directory.EnumerateFiles(Folder).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), name, StringComparison.OrdinalIgnoreCase)), Path.Combine(Folder, name))
        End Function

        ''' <summary>Reads GROUPS.DBF into Groups.</summary>
        Public Function ReadGroups() As List(Of EncoDADGroup)
            Groups = DbfTable.ReadRows(TablePath("GROUPS.DBF")).Select(Function(r) New EncoDADGroup With {
                .GROUP = CStr(r("GROUP")),
                .DESCRIPT = If(r.ContainsKey("DESCRIPT"), CStr(r("DESCRIPT")), "")}).ToList
            Return Groups
        End Function

        Public Function ReadCuts() As List(Of EncoDADCut)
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
            Return If(row.TryGetValue(name, value), TryCast(value, String), Nothing)
        End Function

        Private Shared Function Number(row As Dictionary(Of String, Object), name As String) As Integer
            Dim value As Object = Nothing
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
                If cut.INTRO > 0 Then .ForceIntroEnd = TimeSpan.FromMilliseconds(cut.INTRO)
                If cut.EOM > 0 Then .ForceExtro = TimeSpan.FromMilliseconds(cut.EOM)
                If cut.STARTDATE.HasValue Then .ForceStartDateUtc = Date.SpecifyKind(cut.STARTDATE.Value, DateTimeKind.Local).ToUniversalTime
                If cut.KILLDATE.HasValue Then .ForceEndDateUtc = Date.SpecifyKind(cut.KILLDATE.Value, DateTimeKind.Local).ToUniversalTime
            End With
            Return params
        End Function

        ''' <summary>The cut's audio file: the file in the folder named after the cut, whatever its extension.</summary>
        Public Function GetCutAudioFile(cut As EncoDADCut) As String
            Return Directory.EnumerateFiles(Folder).FirstOrDefault(Function(f) String.Equals(Path.GetFileNameWithoutExtension(f), cut.CUT, StringComparison.OrdinalIgnoreCase) AndAlso Not Path.GetExtension(f).Equals(".DBF", StringComparison.OrdinalIgnoreCase))
        End Function
    End Class
End Namespace
