' Manual stress tests for the main window, each started from a toggle button and repeating one
' operation many times, with awaited delays so the UI stays responsive between passes. Two tests
' open and close media-information and segue-editor windows against the first matching view tile,
' stopping when their button is unchecked or after 1000 passes. The other two loop on the flags
' _TestMediaEditRunning and _TestEnablersRunning, which they set to True but never clear, then
' report how many passes ran.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Ink
Imports System.Xml.Serialization
Imports GaldeLio.Common6.Common
Imports GaldeLio.Common6.UI.CommonUiFunctions
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6.CodeElements
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.IDatabase
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Enums
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Prism.Events
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Grid
Imports Telerik.Windows.Controls.Navigation
Imports Telerik.Windows.Data

Partial Friend Class MainWindow
    Inherits System.Windows.Window

#Region "Test Stuff Commands"

    ''' <summary>
    ''' Test the MediaItemInformationWindow
    ''' </summary>
    Private Async Sub TestMediaInfoViewButton_Checked(sender As Object, e As RoutedEventArgs) Handles TestMediaInfoViewButton.Checked
        'Find a MediaGridView
        Dim FirstGridView As MediaGridView = My.Application.GetFirstViewTileOfType(Of MediaGridView)()
        ' Every pass reads the selection from this view, so without one there is nothing to
        ' display.
        If FirstGridView Is Nothing Then
            MsgBox(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoMediagridViewAvailableText, vbExclamation)
            Exit Sub
        End If
        For i = 1 To 1000
            ' The media is re-read on every pass from whatever is selected at that moment, so
            ' changing the grid selection mid-test changes what later windows show.
            Dim Media As MediaItem = _MyriadDatabase.Media.ReadItem(FirstGridView.AllViewModelItems.SelectedMediaId, False)
            Dim x As MediaItemInformationWindow
            ' Checked before each window is created, so unchecking stops the test without opening
            ' another window.
            If TestMediaInfoViewButton.IsChecked = False Then Exit Sub
            x = New MediaItemInformationWindow(My.Application.MyriadDatabase,
                    FirstGridView.StationId, My.Application.MediaEngine, FirstGridView.Qae, My.Application.DirectoryDatabase, FirstGridView.StationRecentInfo, My.Application) With {.Owner = GetWindow(sender)}
            CenterOverElement(x, sender)
            x.DisplayItemAsync(Media)
            ' The window is shown before the warnings tab is selected.
            x.Show()
            x.InfoViewControl.WarningsTabItem.IsSelected = True
            ' Each window stays open for 3 seconds, so a full 1000-pass run takes about 50
            ' minutes.
            Await Task.Delay(3000)
            x.Close()
            x = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Tests the SegEditWIndow.
    ''' </summary>
    Private Async Sub TestSegEditMenu_Click(sender As Object, e As RoutedEventArgs) Handles TestSegEditButton.Click
        Dim SegEditWindow As SegueEditorWindow
        Dim PrimaryLogView As LogView

        PrimaryLogView = My.Application.GetFirstViewTileOfType(Of LogView)()
        If PrimaryLogView Is Nothing Then
            MsgBox(MyriadPlayoutCore6.My.Resources.CommandResources.NoLogViewAvailableText, vbExclamation)
        Else
            ' Ends after 1000 passes or once the button is unchecked, checked at the start of each
            ' pass.
            For i As Integer = 1 To 1000
                If TestSegEditButton.IsChecked = False Then Exit For
                ' Running the command on the highlighted log item is expected to open a
                ' SegueEditorWindow, which the loop below then finds among the application's open
                ' windows.
                PrimaryLogView.SegEditCommand.Execute(PrimaryLogView.VisibleLogViewItems.HighlitItem)
                For Each wnd In My.Application.Windows
                    If TypeOf wnd Is SegueEditorWindow Then
                        SegEditWindow = wnd

                        ' Sequence per window: wait 1.5 s, play for 4 s, jump 3 s beyond the
                        ' current position, play 2 s more, then stop before closing.
                        Await Task.Delay(1500)
                        SegEditWindow.SegEditView.SegueEditor.StartPlayback()
                        Await Task.Delay(4000)
                        Await SegEditWindow.SegEditView.SegueEditor.SeekSegueAsync(SegEditWindow.SegEditView.SegueEditor.CurrentPosition.Add(TimeSpan.FromSeconds(3)))
                        Await Task.Delay(2000)

                        Await SegEditWindow.SegEditView.SegueEditor.StopSegueAsync()
                        SegEditWindow.Close()
                        SegEditWindow = Nothing
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Open and close the SmoothEditor a few times
    ''' </summary>
    Private Async Sub TestMediaEditButton_Checked(sender As Object, e As RoutedEventArgs) Handles TestMediaEditButton.Checked
        Dim SmoothEdit As SmoothEditWindow

        _TestMediaEditRunning = True
        Dim Count As Integer = 0
        With _MyriadDatabase
            ' Nothing in this method sets the flag to False, so the loop ends only when the flag
            ' is cleared elsewhere or no editor window is returned.
            Do While _TestMediaEditRunning
                ' The same media id, 1234, is edited on every pass.
                SmoothEdit = Await EditMediaItemAsync(Me, 1234, Nothing, EditMediaTypeEnum.Eddy, Nothing)
                If SmoothEdit Is Nothing Then Exit Do
                Await Task.Delay(1250)
                Await SmoothEdit.CloseMeAsync(False)
                Await Task.Delay(500)
                Count += 1
            Loop
        End With

        ' Count holds the number of completed open-and-close cycles.
        MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CarriedOutEditChecksText, Count), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Keep turning enablers ON and OFF
    ''' </summary>
    Private Async Sub TestEnablerButton_Checked(sender As Object, e As RoutedEventArgs) Handles TestEnablerButton.Checked
        ' The test needs at least one open station to read enablers for.
        If My.Application.ActiveStations.Keys.Count = 0 Then
            MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoStationsOpenText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        _TestEnablersRunning = True
        Dim Count As Integer = 0
        With _MyriadDatabase
            ' Always uses the station under the first key in ActiveStations.
            Dim StationInfo As StationInfo = .Stations(My.Application.ActiveStations.Keys(0))
            Do While _TestEnablersRunning
                ' The enabler code is re-read every half second until the flag is cleared.
                Await .ReadStationEnablerCodeAsync(StationInfo.StationId, True, False, False)
                Await Task.Delay(500)
                Count += 1
            Loop
        End With

        ' Count holds the number of completed enabler reads.
        MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CarriedOutEnablerChecksText, Count), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

#End Region

End Class
