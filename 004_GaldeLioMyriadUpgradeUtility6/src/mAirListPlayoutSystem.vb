' Lets the user pick an mAirList database file and imports its attributes and tracks into the
' Myriad database. PromptForDataSourceAsync picks the file, counts its tracks and may raise the
' Myriad maximum media ID before returning an ImportDataSourceInfoMAirList that wraps an
' mAirListDatabase for that file. The other methods take that info object back as the base type,
' cast it and hand the work to its SourceDatabase, so the object returned by the prompt is the one
' they need.
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList
Imports GaldeLio.MyriadMediaEngineCore6

Public Class mAirListPlayoutSystem
    Inherits SourcePlayoutSystemBase

    ''' <summary>
    ''' Carries the chosen file and the mAirListDatabase built from it between the prompt and the
    ''' later import calls; ImportMode and ImportAsHeadersOnly are passed straight through to the
    ''' media import.
    ''' </summary>
    Public Class ImportDataSourceInfoMAirList
        Inherits ImportDataSourceInfoBase

        Public Property ImportMode As mAirListDatabase.ImportModeEnum
        Public Property Tracks As List(Of mAirListTrack)
        Public Property StationAttributes As New List(Of StationAttribute)
        Public Property SourceDatabasePath As String
        Public Property SourceDatabase As mAirListDatabase
        Public Property ImportAsHeadersOnly As Boolean

        Public Overrides ReadOnly Property Caption As String
            Get
                Return "mAirList"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Shape of the JSON kept in My.Settings.mAirListSettings; the prompt reads only DatabaseFile
    ''' from it, to preselect the file used last time.
    ''' </summary>
    Public Class mAirListImportSettings
        Public Property DatabaseFile As String
        Public Property Mappings As New List(Of AttributeMappingSetting)

    End Class

    ''' <summary>
    ''' One mapping from a source attribute name to a destination attribute type and name.
    ''' </summary>
    Public Class AttributeMappingSetting
        Public Property SourceName As String
        Public Property DestinationType As DestinationAttribute.DestinationTypeEnum
        Public Property DestinationName As String

    End Class

    Public Overrides Async Function PromptForDataSourceAsync(ByVal parentWindow As Windows.Window, ByVal silentMode As Boolean) As Task(Of ImportDataSourceInfoBase)

        Const mDEBUG_MODE As DebugMode = DebugMode.Normal
        EnterMethod2(mDEBUG_MODE)

        Dim OFD As New Microsoft.Win32.OpenFileDialog
        OFD.Filter = "mAirList databases (*.mldb)|*.mldb|All Files (*.*)|*.*"
        OFD.DefaultExt = "*.mldb"
        OFD.CheckFileExists = True
        OFD.Title = "Select mAirList database file"

        ' The default folder is used as the dialog's starting point only when it exists on this
        ' machine.
        Dim mAirListPath As String = "C:\ProgramData\mAirList"
        If IO.Directory.Exists(mAirListPath) Then OFD.InitialDirectory = mAirListPath

        ' A saved file that still passes CheckFileExists overrides the default folder and is
        ' preselected.
        If Not String.IsNullOrWhiteSpace(My.Settings.mAirListSettings) Then
            Dim settings As mAirListImportSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of mAirListImportSettings)(My.Settings.mAirListSettings)
            If CheckFileExists(settings.DatabaseFile) Then
                OFD.InitialDirectory = IO.Path.GetDirectoryName(settings.DatabaseFile)
                OFD.FileName = settings.DatabaseFile
            End If
        End If

        ' The bare file name resolves against InitialDirectory, which is already the default
        ' folder here because that folder must exist for this file to exist.
        If String.IsNullOrWhiteSpace(OFD.FileName) AndAlso IO.File.Exists(IO.Path.Combine(mAirListPath, "database.mldb")) Then
            OFD.FileName = "database.mldb"
        End If

        If Not OFD.ShowDialog(parentWindow) Then
            ExitMethod2(mDEBUG_MODE, "User Cancelled")
            Return Nothing
        End If

        ' A placeholder is created first so its Caption can be used in the messages and error
        ' report before the real info object is built.
        Dim importInfo As New ImportDataSourceInfoMAirList
        ' The connection string comes from a temporary mAirListDatabase so the track count opens
        ' the file with the same settings the import uses.
        Dim conString = New mAirListDatabase(OFD.FileName, My.Application.MyriadDatabase).ConnectionString

        Try
            Dim result As Integer
            Using con As New SQLite.SQLiteConnection(conString)
                Await con.OpenAsync
                ' The number of rows in the items table is treated as the number of tracks that
                ' need media IDs.
                Dim cmdText As String = "SELECT COUNT([idx]) FROM [items]"
                Using cmd As New SQLite.SQLiteCommand(cmdText, con)
                    result = Await cmd.ExecuteScalarAsync
                End Using
            End Using

            If result <= My.Application.MyriadDatabase.MaxMediaId Then
                'it's all good
            Else
                ' Rounds up to the next whole hundred thousand minus one, so the new limit is
                ' never below the count; for example 250000 gives (2 + 1) * 100000 - 1 = 299999,
                ' and 100000 gives 199999.
                Dim NewMaxMediaID As Integer = CInt((Math.Floor(result / 100000) + 1) * 100000 - 1)
                Dim res As MessageBoxResult = HelperWpf.TopMostMessageBox.Show($"There are {result} Tracks in this {importInfo.Caption} database, which is higher than the maximum Myriad Media ID. Do you want your maximum MediaWall ID increasing to {NewMaxMediaID} to allow all {importInfo.Caption} Tracks to be imported?" & vbCrLf & vbCrLf &
                                    $"You will need to restart all other Myriad applications to recognise the new higher limit.", GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                ' Yes raises the limit and writes the settings to the database; No continues with
                ' the limit unchanged; Cancel abandons the import as if the dialog had been
                ' cancelled.
                Select Case res
                    Case MessageBoxResult.Yes
                        My.Application.MyriadDatabase.DatabaseSettings.Media.MaxMediaId = NewMaxMediaID
                        Await DbCoreShared.WriteDatabaseSettingsAsync(My.Application.MyriadDatabase, My.Application.MyriadDatabase.DatabaseSettings)
                    Case MessageBoxResult.Cancel
                        Return Nothing
                End Select

            End If

            ' Replaces the placeholder only after every check has passed, so any failure above
            ' returns before a usable source exists.
            Dim newInfo As New ImportDataSourceInfoMAirList With {.SourceDatabasePath = OFD.FileName,
                                                                  .SourceDatabase = New mAirListDatabase(OFD.FileName, My.Application.MyriadDatabase)}
            importInfo = newInfo

        Catch ex As Exception
            ' A failure while opening the file, counting or saving the new limit is reported and
            ' returns Nothing, the same result the caller gets for a cancel.
            ReportError($"opening the {importInfo.Caption} database file {OFD.FileName}", ex)
            Return Nothing

        End Try

        ExitMethod2(mDEBUG_MODE)
        Return importInfo

    End Function

    Public Async Function ReadAttributeNamesAsync(ByVal parentWindow As Windows.Window,
                                                  ByVal sourceBase As ImportDataSourceInfoBase,
                                                  ByVal includeFolders As Boolean
                                                  ) As Task(Of List(Of mAirListAttribute))

        ' Passes straight through to the source database.
        Return Await TryCast(sourceBase, ImportDataSourceInfoMAirList).SourceDatabase.ReadAttributeNamesAsync(parentWindow, includeFolders)

    End Function

    ''' <summary>
    ''' Returns False both for a source of another type and after reporting an exception, and True
    ''' only when the attribute import finishes; the Finally logs the exit on both of those Try
    ''' paths.
    ''' </summary>
    Public Overrides Async Function ImportAttributeNamesAsync(ByVal parentWindow As Windows.Window,
                                                              ByVal sourceBase As ImportDataSourceInfoBase
                                                              ) As Task(Of Boolean)

        Const mDEBUG_MODE As DebugMode = DebugMode.Normal
        EnterMethod2(mDEBUG_MODE)

        Dim source As ImportDataSourceInfoMAirList = TryCast(sourceBase, ImportDataSourceInfoMAirList)

        If source Is Nothing Then
            ExitMethod2(mDEBUG_MODE, "Wrong source type")
            Return False
        End If

        Try
            Await source.SourceDatabase.ImportAttributeNamesAsync

        Catch ex As Exception
            ReportError($"Importing Attributes from the {source.Caption} database", ex)
            Return False

        Finally
            ExitMethod2(mDEBUG_MODE)

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Prepares the wrapped source database; a source of another type is only logged and the method
    ''' returns without doing anything.
    ''' </summary>
    Public Async Function InitialiseAsync(ByVal sourceBase As ImportDataSourceInfoBase) As System.Threading.Tasks.Task

        Dim ips As ImportDataSourceInfoMAirList = TryCast(sourceBase, ImportDataSourceInfoMAirList)
        If ips Is Nothing Then
            ExitMethod2(DebugMode.Normal, "Wrong source type")
            Return

        End If

        Await ips.SourceDatabase.InitialiseAsync

    End Function

    ''' <summary>
    ''' Returns the count from the source database; the early Return Nothing on a wrong source type
    ''' gives 0 for an Integer, the same value as "none imported".
    ''' </summary>
    Public Overrides Async Function ImportMediaItemsAsync(ByVal parentWindow As Windows.Window,
                                                          ByVal sourceBase As ImportDataSourceInfoBase,
                                                          ByVal params As ImportMediaParams,
                                                          ByVal silentMode As Boolean
                                                          ) As Task(Of Integer)

        Const mDEBUG_MODE As DebugMode = DebugMode.Normal
        EnterMethod2(mDEBUG_MODE)
        Dim source As ImportDataSourceInfoMAirList = TryCast(sourceBase, ImportDataSourceInfoMAirList)

        If source Is Nothing Then
            ExitMethod2(mDEBUG_MODE, "Wrong source type")
            Return Nothing

        End If

        Dim importResult As Integer
        Try
            ' The media ID range comes from the caller's params, while progress reporting, import
            ' mode and the headers-only flag come from the source info.
            importResult = Await source.SourceDatabase.ImportMediaItemsAsync(params.StartMediaID, params.EndMediaID,
                                                                             source.Progress, source.ImportMode, source.ImportAsHeadersOnly
                                                                             )

            ' The source database reports -1 when it has no tracks and 0 when none imported, and
            ' either value is returned unchanged after the message, which silent mode leaves out.
            If Not silentMode AndAlso importResult = -1 Then
                HelperWpf.TopMostMessageBox.Show($"There are no Tracks in the {source.Caption} database, so there is nothing to import.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            ElseIf Not silentMode AndAlso importResult = 0 Then
                HelperWpf.TopMostMessageBox.Show($"Although there are Tracks in the {source.Caption} database, none were successfully imported.", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If

        Catch ex As Exception
            ' After an exception importResult still holds its default of 0, so the caller gets 0
            ' once the error has been reported.
            ReportError($"importing Media from the {source.Caption} database", ex, silentMode)

        End Try

        ExitMethod2(mDEBUG_MODE)

        Return importResult

    End Function


End Class
