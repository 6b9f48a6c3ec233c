' Imports a PlayIt Live SQLite database into the Myriad system. PromptForDataSourceAsync lets the
' user pick the database file, counts its tracks, may raise Myriad's maximum media ID to fit them,
' and returns an ImportDataSourceInfoPlayItLive holding the path and a PlayItLiveDatabase wrapper.
' ImportAttributeNamesAsync and ImportMediaItemsAsync take that object back, cast it, and hand the
' work to the wrapper, catching exceptions and passing them to ReportError. The prompt must
' therefore produce a source first; a source of any other type makes the imports return False or
' 0.
Imports System.Data.SQLite
Imports System.Windows
Imports HelperWpf
Imports GaldeLio.Common6
Imports GaldeLio.Common6.General
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Public Class PlayItLivePlayoutSystem
  Inherits SourcePlayoutSystemBase

  ''' <summary>
  ''' Only StationAttributes gets a list in the constructor, so Tracks and Groups stay Nothing
  ''' unless something else sets them.
  ''' </summary>
  Public Class ImportDataSourceInfoPlayItLive
    Inherits ImportDataSourceInfoBase

    Public Sub New()
      Me.StationAttributes = New List(Of StationAttribute)
    End Sub

    Public Overrides ReadOnly Property Caption As String
      Get
        Return "PlayIt Live"
      End Get
    End Property

    Public Property Tracks As List(Of PlayItLiveTrack)
    Public Property Groups As List(Of PlayItLiveTrackGroup)
    Public Property StationAttributes As List(Of StationAttribute)

    Public Property SourceDatabasePath As String
    Public Property SourceDatabase As PlayItLiveDatabase

  End Class

  Public Overrides Async Function PromptForDataSourceAsync(parentWindow As Windows.Window, silentMode As Boolean) As Task(Of ImportDataSourceInfoBase)
    EnterMethod2()
    Dim dlg As New Microsoft.Win32.OpenFileDialog()
    dlg.Filter = "PlayIt Live databases (*.db)|*.db|All Files (*.*)|*.*"
    dlg.DefaultExt = "*.db"
    dlg.CheckFileExists = True
    ' The folder and the preselected file name are each applied only when they exist on disk, so
    ' on other machines the dialog opens at its own default.
    Dim PlayitLiveFolder As String = "C:\ProgramData\PlayIt Live"
    If System.IO.Directory.Exists(PlayitLiveFolder) Then dlg.InitialDirectory = PlayitLiveFolder
    If System.IO.File.Exists(System.IO.Path.Combine(PlayitLiveFolder, "playitlive.db")) Then dlg.FileName = "playitlive.db"
    If dlg.ShowDialog(parentWindow) <> True Then
      ExitMethod2(, "User Cancelled")
      Return Nothing
    End If

    Dim connectionString As String
    Dim nTracks As Integer

    Dim importSourceInfo As ImportDataSourceInfoPlayItLive = Nothing

    ' This wrapper is built only to read its connection string for the track count; the one kept
    ' in the returned source is created separately below.
    connectionString = (New PlayItLiveDatabase(dlg.FileName, My.Application.MyriadDatabase)).ConnectionString
    Try
    Using connection As New SQLiteConnection(connectionString)
      Await connection.OpenAsync()
      ' Only rows of type 'Track' in the Objects table are counted, and the scalar result is
      ' converted with CInt.
      Dim commandText As String = "SELECT COUNT([GUID]) FROM [Objects] WHERE [Type] = 'Track'"
      Using command As New SQLiteCommand(commandText, connection)
        nTracks = CInt(Await command.ExecuteScalarAsync)
      End Using
    End Using
    ' The limit is offered for change only when the track count is above the current maximum.
    ' Cancel abandons the source, No carries on with the old limit, and Yes stores the new value
    ' in the settings and writes them back to the database.
    If nTracks > My.Application.MyriadDatabase.MaxMediaId Then
      ' The "/" operator gives a Double, so Floor plus one gives the next whole 100,000 above the
      ' count, and one is taken off. For example, 123,456 tracks give 199,999.
      Dim NewMaxValue As Int32 = CInt((Math.Floor(nTracks / 100000) + 1) * 100000 - 1)
      Dim response As MessageBoxResult = TopMostMessageBox.Show(String.Format("There are {0} Tracks in this PlayIt Live database, which is higher than the maximum Myriad Media ID. Do you want your maximum Mediawall ID increasing to {1} to allow all PlayIt Live Tracks to be imported?" & ControlChars.NewLine & ControlChars.NewLine &
        "You will need to restart all other Myriad applications to recognise the new higher limit.", nTracks, NewMaxValue),
        GetApplicationTitle(),
        System.Windows.MessageBoxButton.YesNoCancel, System.Windows.MessageBoxImage.Question)
      Select Case response
        Case MessageBoxResult.Cancel
          Return Nothing
        Case MessageBoxResult.Yes
          ' increase the maximum media ID
          My.Application.MyriadDatabase.DatabaseSettings.Media.MaxMediaId = NewMaxValue
          Await DbCoreShared.WriteDatabaseSettingsAsync(My.Application.MyriadDatabase, My.Application.MyriadDatabase.DatabaseSettings)
      End Select
    End If

      ' This is reached after any change to the maximum media ID, so the new wrapper is created
      ' once the settings have been written.
      importSourceInfo = New ImportDataSourceInfoPlayItLive() With {
      .SourceDatabasePath = dlg.FileName,
      .SourceDatabase = New PlayItLiveDatabase(dlg.FileName, My.Application.MyriadDatabase)
      }
    Catch ex As Exception
      ReportError("opening the PlayIt Live database file " & dlg.FileName, ex, False)
      Return Nothing
    End Try

    ExitMethod2(, "")
    Return importSourceInfo
  End Function

  Public Overrides Async Function ImportAttributeNamesAsync(parentWindow As Windows.Window, sourceBase As ImportDataSourceInfoBase) As Task(Of Boolean)
    EnterMethod2()
    ' TryCast gives Nothing for any other source type instead of throwing, which leads to the
    ' False return.
    Dim source As ImportDataSourceInfoPlayItLive = TryCast(sourceBase, ImportDataSourceInfoPlayItLive)
    If source Is Nothing Then
      ExitMethod2(, "Wrong source type")
      Return False
    End If

    Try
      ' True is returned only when the wrapper finishes without throwing.
      Await source.SourceDatabase.ImportAttributeNamesAsync()
    Catch ex As Exception
      ReportError("Importing Attributes from the PlayIt Live database", ex, False)
      Return False
    End Try

    Return True

  End Function

  Public Overrides Async Function ImportMediaItemsAsync(parentWindow As Windows.Window, sourceBase As ImportDataSourceInfoBase, params As ImportMediaParams, silentMode As Boolean) As Task(Of Integer)
    EnterMethod2()
    Dim source As ImportDataSourceInfoPlayItLive = TryCast(sourceBase, ImportDataSourceInfoPlayItLive)
    If source Is Nothing Then
      ExitMethod2(, "Wrong source type")
      Return 0
    End If


    Dim NewMaterialCount As Int32
    Try
      ' The media ID range comes from params and progress is reported through the source's own
      ' Progress object.
      NewMaterialCount = Await source.SourceDatabase.ImportMediaItemsAsync(params.StartMediaID, params.EndMediaID, sourceBase.Progress, silentMode)
      ' -1 means the source held no tracks and 0 means none were imported. Each gets its own
      ' message, except in silent mode.
      If Not silentMode AndAlso NewMaterialCount = -1 Then
        TopMostMessageBox.Show("There are no Tracks in the PlayIt Live database, so there is nothing to import.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
      ElseIf Not silentMode AndAlso NewMaterialCount = 0 Then
        TopMostMessageBox.Show("Although there are Tracks in the PlayIt Live database, none were successfully imported.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
      End If
    Catch ex As Exception
      ' If the call throws, NewMaterialCount keeps its default of 0, so the caller gets 0.
      ReportError("importing Media from the PlayIt Live database", ex, silentMode)
    End Try

    ExitMethod2(, "")
    ' A -1 from the wrapper is passed back unchanged, so callers must treat -1 as the empty-source
    ' case.
    Return NewMaterialCount

  End Function


End Class
