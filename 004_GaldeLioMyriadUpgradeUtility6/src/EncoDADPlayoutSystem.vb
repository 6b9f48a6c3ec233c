' Enco DAD source for the upgrade import. The prompt step opens the chosen folder as an
' EncoDADDatabase tied to the Myriad database, checks the highest cut number against the Myriad
' maximum media ID, and wraps the database in an ImportDataSourceInfoEncoDAD. The attribute and
' media import steps take that info back, cast it, and hand the work to the database, so the
' prompt must succeed before either import can do anything. Failures go to ReportError and come
' back as Nothing, False or 0 rather than being thrown.
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Public Class EncoDADPlayoutSystem
  Inherits SourcePlayoutSystemBase

#Region " Public Properties "


  Private _Database As EncoDADDatabase

  Public Property Database As EncoDADDatabase
    Get
      Return Me._Database
    End Get
    Set(value As EncoDADDatabase)
      If (Me._Database Is Nothing) OrElse (Not Me._Database.Equals(value)) Then

        Me._Database = value
        Me.NotifyPropertyChanged(NameOf(Me.Database))

      End If
    End Set
  End Property
#End Region

#Region " PromptForFolder "
  Public Overrides Async Function PromptForDataSourceAsync(parentWindow As Window, silentMode As Boolean) As Task(Of ImportDataSourceInfoBase)

    Dim selectedFolder As String = UI.BrowseForFolder.ShowDialog(parentWindow, "Select the folder that contains your Enco CUTS.DBF file", "C:\DAD")

    ' A blank folder result stops here before any database file is opened.
    If String.IsNullOrWhiteSpace(selectedFolder) Then Return Nothing

    Dim encoDADInfo As ImportDataSourceInfoEncoDAD = Nothing

    Try

      Dim encoDAD As New EncoDADDatabase(selectedFolder, My.Application.MyriadDatabase)
      encoDAD.ReadGroups()

      ' Val takes the leading number of each CUT, so a cut of "123X" counts as 123 and a
      ' non-numeric one as 0. With no cuts at all, FirstOrDefault gives 0.
      Dim lastCut = encoDAD.ReadCuts.OrderByDescending(Function(c) Val(c.CUT)).Select(Function(c) Val(c.CUT)).FirstOrDefault
      Const idIncrement As Double = 100000
      Dim maxMediaID = My.Application.MyriadDatabase.MaxMediaId
      If lastCut > maxMediaID Then
        ' Rounds up to the next multiple of 100000 above the last cut, minus one. For example, a last cut of 123456
        ' gives 200000 - 1 = 199999. A result outside Integer range throws, and the catch below
        ' reports it.
        Dim newMaximum = CInt((Math.Floor(lastCut / idIncrement) + 1) * idIncrement - 1)
        Dim messageBoxResult = HelperWpf.TopMostMessageBox.Show($"The last Cut ID is {lastCut} which is higher than the maximum Myriad Media ID. Do you want your maximum Mediawall ID increasing to {newMaximum} to allow all Enco DAD Cuts to be imported?" & vbCrLf & vbCrLf & "You will need to restart all other Myriad applications to recognise the new higher limit.", General.GetApplicationTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
        ' Cancel abandons the source entirely, while No keeps the current limit and still returns
        ' the source.
        Select Case messageBoxResult
          Case MessageBoxResult.Cancel
            Return Nothing
          Case MessageBoxResult.Yes
            ' The new limit is set on the in-memory settings first, then the whole settings object
            ' is written back to the database.
            My.Application.MyriadDatabase.DatabaseSettings.Media.MaxMediaId = newMaximum
            Await DbCoreShared.WriteDatabaseSettingsAsync(My.Application.MyriadDatabase, My.Application.MyriadDatabase.DatabaseSettings)
        End Select
      End If

      encoDADInfo = New ImportDataSourceInfoEncoDAD With {.SourceDatabase = encoDAD}

      ' Database is assigned only after every step above succeeds, so a failed open leaves the
      ' previous value in place.
      Me.Database = encoDAD

    Catch ex As Exception
      ReportError($"opening the Enco DAD cuts.dbf and groups.dbf database files in '{selectedFolder}'", ex)
      Return Nothing
    End Try

    Return encoDADInfo

  End Function
#End Region

#Region " ImportAttributeNames "
  Public Overrides Async Function ImportAttributeNamesAsync(parentWindow As Window, sourceBase As ImportDataSourceInfoBase) As Task(Of Boolean)

    Dim sourceInfo As ImportDataSourceInfoEncoDAD = TryCast(sourceBase, ImportDataSourceInfoEncoDAD)

    ' Any other info type is rejected quietly, without a report.
    If sourceInfo Is Nothing Then Return False

    Try
      Await sourceInfo.SourceDatabase.ImportAttributeNamesAsync
    Catch ex As Exception
      ReportError("Importing Attributes from the Enco DAD database", ex)
      Return False
    End Try

    Return True

  End Function
#End Region

#Region " ImportMediaItems "
  Public Overrides Async Function ImportMediaItemsAsync(parentWindow As Window, sourceBase As ImportDataSourceInfoBase, params As ImportMediaParams, silentMode As Boolean) As Task(Of Integer)

    Dim sourceInfo As ImportDataSourceInfoEncoDAD = TryCast(sourceBase, ImportDataSourceInfoEncoDAD)

    If sourceInfo Is Nothing Then Return 0

    Dim importResult As Integer

    Try

      importResult = Await sourceInfo.SourceDatabase.ImportMediaItemsAsync(params.StartMediaID, params.EndMediaID, sourceBase.Progress, silentMode)
      ' -1 means the source has no tracks. 0 means tracks exist but none imported. Silent mode
      ' shows neither message.
      If Not silentMode AndAlso importResult = -1 Then
        HelperWpf.TopMostMessageBox.Show("There are no Tracks in the Enco DAD database, so there is nothing to import.", General.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
      ElseIf Not silentMode AndAlso importResult = 0 Then
        HelperWpf.TopMostMessageBox.Show("Although there are Tracks in the Enco DAD database, none were successfully imported.", General.GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
      End If

    Catch ex As Exception
      ' If the import throws, importResult is never assigned, so 0 is returned after the error is
      ' reported.
      ReportError("importing Media from the Enco DAD database", ex, silentMode)
    End Try

    Return importResult

  End Function
#End Region

End Class
