' Checks the chosen SQL Server connection, lists the Myriad databases found there, and drives the
' wizard's page navigation and closing. DoDatabaseChecksAsync builds the shared _Progress model
' with two items and shows it in an owned progress window. It then fills AvailableDatabases,
' SelectedDatabase and IsNewDatabase for later pages. The connection test runs on a worker task
' while a second task counts the progress bar down toward a timeout. Next and Back both let
' OnLeavingPageAsync choose or veto the destination before CurrentPage changes and
' OnEnteredPageAsync runs.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Prism.Commands

Partial Class SetupWizard
    Inherits Window
    Implements INotifyPropertyChanged

#Region "Database Management - Connections and Selection"

    Public Async Function DoDatabaseChecksAsync() As Task(Of Boolean)
        ' The delay starts now and is awaited only on the success path, so a successful check
        ' keeps the progress window up for at least about a second instead of flashing.
        Dim FinishDelayTask = Task.Delay(1000)

        _Progress = New ProgressClass With {
            .MultiLineCaption = MyriadDatabaseCore6.My.Resources.SetupWizardResources.DatabaseChecksText,
            .MultiLine = True,
            .ShowSuccess = True}
        Dim TestSqlConnection As New ProgressItem(MyriadDatabaseCore6.My.Resources.SetupWizardResources.TestingDatabaseConnectionText)
        _Progress.AddAction(TestSqlConnection)
        Dim ReadingMyriadDatabases As New ProgressItem(MyriadDatabaseCore6.My.Resources.SetupWizardResources.ReadingMyriadDatabasesText)
        _Progress.AddAction(ReadingMyriadDatabases)

        Dim ProgressWindow As ProgressBarWindow = Nothing

        Try
            ProgressWindow = New ProgressBarWindow(_Progress) With {
                .Owner = Me}
            HelperWpf.CenterOverElement(ProgressWindow, Me)
            ProgressWindow.Show()

            Dim ConnectOK = Await TestDBConnectionWithProgressAsync(TestSqlConnection, timeOutDuration:=10, silentMode:=False)
            TestSqlConnection.Progress = 100
            ' IIf returns Object, hence the CType back to the enum.
            TestSqlConnection.Success = CType(IIf(ConnectOK, ProgressItem.SuccessEnum.Passed, ProgressItem.SuccessEnum.Failed), ProgressItem.SuccessEnum)

            ' Returning here still runs the Finally block, so the window closes and the reading
            ' item is never marked.
            If Not ConnectOK Then Return False

            'at this stage, the connection can be made or we have a partial database
            'to get to this point, the user has told us where the SQL instance is, what DB we want, domain, windows / sql logon etc

            Dim AutoDatabases = Await Databases.ReadAllDatabaseDescriptionsAsync(SQLConnectionSettings.ConnectionString, DatabaseDescription.DatabaseTypeEnum.Myriad, Nothing, -1, False)
            ReadingMyriadDatabases.Success = ProgressItem.SuccessEnum.Passed
            ReadingMyriadDatabases.Progress = 100
            ' No databases, or Nothing, means the wizard treats this as creating a new database
            ' with nothing selected.
            If AutoDatabases Is Nothing OrElse AutoDatabases.Count = 0 Then
                AvailableDatabases = New ObservableCollection(Of DatabaseDescription)
                SelectedDatabase = Nothing
                IsNewDatabase = True
            Else
                AvailableDatabases = New ObservableCollection(Of DatabaseDescription)(AutoDatabases)
                'select the one that was last used
                SelectedDatabase = (From d In AutoDatabases Order By d.LastAccessedDateTime Descending).FirstOrDefault
                IsNewDatabase = False
            End If

            Await FinishDelayTask

            Return True
        Catch ex As Exception
            ReportError(MyriadDatabaseCore6.My.Resources.SetupWizardResources.CarryingOutChecksOnTheDatabaseConfigurationErrorText, ex, False)
            Return False
        Finally
            ' Runs on every exit path, including the early failed-connection return and the
            ' exception path.
            _Progress = Nothing
            If ProgressWindow IsNot Nothing Then
                ProgressWindow.Close()
            End If
            ProgressWindow = Nothing
        End Try
    End Function

    Private Async Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        Dim Args As New WizardNavigationArgs With {
            .IsForward = True}
        Dim OldPage = CurrentPage
        Await OnLeavingPageAsync(Args)
        ' OnLeavingPageAsync can veto the move through Cancel, leaving CurrentPage and the page
        ' statuses untouched.
        If Args.Cancel Then
            Return
        End If
        ' The target comes from Args.DestinationPage set by OnLeavingPageAsync; if no page has
        ' that type, CurrentPage becomes Nothing.
        CurrentPage = (From p In Pages Where p.PageType = Args.DestinationPage).FirstOrDefault
        UpdatePageStatuses(OldPage, CurrentPage, Args.IsForward)
        Await OnEnteredPageAsync(Args)
    End Sub

    Private Async Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        ' Unlike NextButton_Click, IsForward is not set here, so the leaving handler receives this
        ' as a non-forward move.
        Dim Args As New WizardNavigationArgs
        Dim OldPage = CurrentPage
        Await OnLeavingPageAsync(Args)
        If Args.Cancel Then
            Return
        End If
        CurrentPage = (From p In Pages Where p.PageType = Args.DestinationPage).FirstOrDefault
        UpdatePageStatuses(OldPage, CurrentPage, Args.IsForward)
        Await OnEnteredPageAsync(Args)

    End Sub

    ''' <summary>
    ''' Every cancel decision is made before the first Await, because the window acts on e.Cancel as
    ''' soon as this Async Sub yields.
    ''' </summary>
    Private Async Sub SetupWizard_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Refusing while busy also blocks a second close attempt while FinishSetupAsync is still
        ' running.
        If IsBusy Then
            e.Cancel = True
            Exit Sub
        End If
        ' The confirmation is only asked when setup has not completed; answering No keeps the
        ' wizard open.
        If Not _SetupComplete Then
            If MessageBox.Show(MyriadDatabaseCore6.My.Resources.SetupWizardResources.AreYouSureYouWantToCancelSetupQuestionText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                e.Cancel = True
            End If
        End If
        If e.Cancel Then
            Exit Sub
        End If
        IsBusy = True
        Using New WaitCursor
            Await FinishSetupAsync()
        End Using
        IsBusy = False
    End Sub

#End Region

#Region "SQL Server Connection Enumerations"

    ''' <summary>
    ''' Being an Async Sub, callers cannot await it; IsBusy stays True until the test-based
    ''' filtering finishes on a thread-pool thread.
    ''' </summary>
    Private Async Sub RefineSqlServerInstancesAsync()
        IsBusy = True

        'filter out the rubbish from the list of known servers
        Await Task.Run(Sub() RefineSqlServerInstancesWithTest())

        IsBusy = False
    End Sub

#End Region

#Region "Test a DB connection with confidence"

    Private Async Function TestDBConnectionWithProgressAsync(progress As ProgressItem, timeOutDuration As Double, silentMode As Boolean) As Task(Of Boolean)
        Dim Result As Boolean

        Try
            Using New WaitCursor
                ' Example: with timeOutDuration 10, after about 3 seconds some 7 remain, so
                ' Progress becomes 70; the bar counts down from 100.
                Dim TimeOutTime As Date = Date.UtcNow.AddSeconds(timeOutDuration)
                Dim UpdateTaskCancellation As New CancellationTokenSource
                Dim UpdateProgressTask = Task.Run(Async Function()
                                                      ' The token is only checked between delays, so one
                                                      ' more update can land just after cancellation.
                                                      While Not UpdateTaskCancellation.IsCancellationRequested
                                                          Await Task.Delay(500)
                                                          Dim SecondsRemaining As Integer = (TimeOutTime - Date.UtcNow).TotalSeconds
                                                          progress.Progress = CDbl(SecondsRemaining) / timeOutDuration * 100.0
                                                      End While
                                                  End Function, UpdateTaskCancellation.Token)
                Dim TestConnectionTask = Task.Run(Of Boolean)(Async Function()
                                                                  Try
                                                                      Result = TestSqlDBConnection(silentMode:=silentMode)
                                                                      Return Result
                                                                  Catch
                                                                      Throw
                                                                  Finally
                                                                      ' Cancelling in Finally stops the ticker whether the
                                                                      ' test returns or throws, letting WhenAll complete.
                                                                      UpdateTaskCancellation.Cancel()
                                                                  End Try
                                                              End Function)
                'now wait for both tasks, probably not required:
                Await Task.WhenAll(UpdateProgressTask, TestConnectionTask)
            End Using
        Catch ex As Exception
            ' A failure from either task surfaces at WhenAll and is recorded here; Result stays
            ' False when the test itself threw.
            AppendException2(ex)
        End Try
        Return Result
    End Function

#End Region

End Class
