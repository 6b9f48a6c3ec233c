' Copies media items, categories and settings from a chosen source playout system into the current
' MyriadDatabase, and acts as its own binding source through INotifyPropertyChanged. Start Upgrade
' runs StartUpgrade, which picks one Upgrade…Async routine or ImportV4AudioWallAsync from
' My.Application.SelectedSourceSystem. Each routine confirms with the user, opens a
' ProgressBarWindow whose Progress it places on SourcePlayoutDataSource, imports attribute names
' before media items, then logs to MediaEngCoreShared.AppLog and reports a count. ImportActive is
' the shared busy flag: it disables StartUpgradeCommand through CanStartUpgrade and blocks closing
' the window. The cart range fields feed every media import and the generated command line.
Imports System.Windows
Imports System.Linq
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Prism.Commands

Public Class MainWindow
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each property setter below calls this from inside its change check, so a binding refreshes
    ''' only when the stored value was replaced. Callers pass NameOf(...) so the name follows any
    ''' rename.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Created with this window as its argument and kept in a read-only field for the window's
    ''' lifetime; no member of this class reads it afterwards.
    ''' </summary>
    Private ReadOnly _WindowWatcher As Object = New Metrics.WindowWatcher(Me)

    ''' <summary>
    ''' SharedSettings, MyriadDatabase and SelectedSourceSystem read straight through to
    ''' My.Application on every access, so the window keeps no copy of its own and always sees the
    ''' application's current values.
    ''' </summary>
    Public ReadOnly Property SharedSettings As SharedSettings
        Get
            Return My.Application.SharedSettings
        End Get
    End Property

    Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Get
            Return My.Application.MyriadDatabase
        End Get
    End Property

    Public ReadOnly Property SelectedSourceSystem As SourceSystemEnum
        Get
            Return My.Application.SelectedSourceSystem
        End Get
    End Property

    ''' <summary>
    ''' Backing field for the source system chosen for the import. Most Upgrade…Async routines test
    ''' its runtime type to decide whether to reuse it or to build a new system that prompts for its
    ''' data source.
    ''' </summary>
    Private _SourcePlayoutSystem As SourcePlayoutSystemBase

    Public Property SourcePlayoutSystem As SourcePlayoutSystemBase
        Get
            Return _SourcePlayoutSystem
        End Get
        Set
            ' The Nothing test comes first so Equals is never called on Nothing. It also means
            ' that while the field is Nothing, any assignment, even of Nothing, stores the value
            ' and raises the notification.
            If _SourcePlayoutSystem Is Nothing OrElse Not _SourcePlayoutSystem.Equals(Value) Then
                _SourcePlayoutSystem = Value
                ' A v4 source is mirrored into Myriad4, whose setter resets the end cart and
                ' refreshes the commands; a value of any other type leaves Myriad4 as it was.
                Dim asV4System As Myriadv4PlayoutSystem = TryCast(Value, Myriadv4PlayoutSystem)
                If asV4System IsNot Nothing Then
                    Me.Myriad4 = asV4System
                End If
                NotifyPropertyChanged(NameOf(SourcePlayoutSystem))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backing field for the chosen data source. Import routines write their Progress object and
    ''' per-source options onto it just before calling the source system.
    ''' </summary>
    Private _SourcePlayoutDataSource As SourcePlayoutSystemBase.ImportDataSourceInfoBase

    Public Property SourcePlayoutDataSource As SourcePlayoutSystemBase.ImportDataSourceInfoBase
        Get
            Return _SourcePlayoutDataSource
        End Get
        Set
            If _SourcePlayoutDataSource Is Nothing OrElse Not _SourcePlayoutDataSource.Equals(Value) Then
                _SourcePlayoutDataSource = Value
                NotifyPropertyChanged(NameOf(SourcePlayoutDataSource))
            End If
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' For every source but Myriad4, the end cart defaults to
        ' DatabaseSettings.Media.MaxMediaId; for example, 9999 gives a default range of 1 to 9999.
        ' For Myriad4 it stays 0 until Myriad4 is assigned and copies in LastCartNumber.
        Select Case Me.SelectedSourceSystem
            Case SourceSystemEnum.Myriad4

            Case Else
                Me.ImportAudioWallEndCart = Me.MyriadDatabase.DatabaseSettings.Media.MaxMediaId
        End Select

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub MainWindow_Loaded(sender As System.Object,
                                  e As System.Windows.RoutedEventArgs) _
        Handles Me.Loaded
        ' The token returned here is handed back to ExitMethod at the end of the handler, pairing
        ' the two debug calls.
        Dim methodToken As Debug.MethodTokenType = BRDebug.EnterMethod($"MainWindow: {NameOf(MainWindow_Loaded)}")

        ' Sets the window's XmlLanguage from the thread's current culture, so WPF bindings and
        ' formatting in this window follow the user's regional settings instead of the WPF default
        ' of en-US.
        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        ' The title is built in up to three parts. An application title of 'Upgrade', a database
        ' description of 'Main' and a profile named 'Studio' give 'Upgrade - Main (Profile:
        ' Studio)'.
        Dim t As String = My.Application.Info.Title
        ' The null-conditional chain skips the description, instead of throwing, when the
        ' application, its database, the description object or its text is missing.
        If My.Application?.MyriadDatabase?.DatabaseDescription?.Description IsNot Nothing Then
            t &= $" - {My.Application.MyriadDatabase.DatabaseDescription.Description}"
        End If
        If My.Application.SharedSettings IsNot Nothing Then
            ' A profile named 'Profile1' is left out of the title. The comparison ignores case
            ' under the current culture, so 'profile1' is hidden too.
            If Not My.Application.SharedSettings.ProfileName.Equals("Profile1",
                                                                   StringComparison.CurrentCultureIgnoreCase) Then
                t &= $" (Profile: {My.Application.SharedSettings.ProfileName})"
            End If
        End If
        Title = t

        ' Passing False lets the registry setting and the stored timestamp decide whether the
        ' version history page opens at startup.
        Me.DisplayVersionHistoryInformation(False)

        BRDebug.ExitMethod(methodToken)
    End Sub

    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' OnSourceInitialized runs once the window's native handle exists, which the background
        ' hook needs; under a light theme nothing is hooked.
        If TelerikMethods.Current.IsDarkTheme Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

    Private Sub MainWindow_Closed(sender As Object,
                                  e As EventArgs) _
        Handles Me.Closed
        ' Closing the main window ends the whole application, together with any other windows
        ' still open.
        Windows.Application.Current.Shutdown()
    End Sub

    Private _AppLogViewModel As AppLogViewModel

    Public Property AppLogViewModel As AppLogViewModel
        Get
            ' Created on first read around the shared MediaEngCoreShared.AppLog; this first
            ' creation raises no change notification.
            If _AppLogViewModel Is Nothing Then
                _AppLogViewModel =
                    New AppLogViewModel(MediaEngCoreShared.AppLog)
            End If
            Return _AppLogViewModel
        End Get
        Set
            If _AppLogViewModel Is Nothing OrElse Not _AppLogViewModel.Equals(Value) Then
                _AppLogViewModel = Value
                NotifyPropertyChanged(NameOf(AppLogViewModel))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backing field for the configured v4 source. While it is Nothing and the selected source is
    ''' Myriad4, CanStartUpgrade returns False and both v4 menu imports stop with a warning.
    ''' </summary>
    Private _Myriad4 As Myriadv4PlayoutSystem

    Public Property Myriad4 As Myriadv4PlayoutSystem
        Get
            Return _Myriad4
        End Get
        Set
            If _Myriad4 Is Nothing OrElse Not _Myriad4.Equals(Value) Then
                _Myriad4 = Value
                ' Only a non-null system updates the end cart, so clearing Myriad4 when the window
                ' closes leaves ImportAudioWallEndCart unchanged. A LastCartNumber of 500, for
                ' instance, makes the default range 1 to 500.
                If _Myriad4 IsNot Nothing Then
                    Me.ImportAudioWallEndCart = Me.Myriad4.LastCartNumber
                End If
                ' Refreshes the CanExecute state of the window's DelegateCommands, because Start
                ' Upgrade depends on whether Myriad4 is set.
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
                NotifyPropertyChanged(NameOf(Myriad4))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Created without a CanExecute method, so the command stays enabled and does nothing while
    ''' Myriad4 is Nothing.
    ''' </summary>
    Public Property RefreshIssuesCommand As DelegateCommand = New DelegateCommand(AddressOf CheckForIssues)

    Private Sub CheckForIssues()
        If Me.Myriad4 Is Nothing Then
            Exit Sub
        End If
        ' Re-running the v4 issue check can change UpgradeIssues, which ImportV4AudioWallAsync
        ' tests before importing; Start Upgrade's state is refreshed afterwards.
        Me.Myriad4.CheckForUpgradeIssues()
        Me.StartUpgradeCommand.RaiseCanExecuteChanged()
    End Sub

    ''' <summary>
    ''' When True, the media imports cover 1 to the database maximum and ignore the start and end
    ''' cart values. Starts as True.
    ''' </summary>
    Private _ImportEntireAudioWall As Boolean = True

    Public Property ImportEntireAudioWall As Boolean
        Get
            Return _ImportEntireAudioWall
        End Get
        Set(value As Boolean)
            If Not _ImportEntireAudioWall.Equals(value) Then
                _ImportEntireAudioWall = value
                NotifyPropertyChanged(NameOf(ImportEntireAudioWall))
            End If
        End Set
    End Property

    ''' <summary>
    ''' First media id of a partial import; it is only read when ImportEntireAudioWall is False.
    ''' </summary>
    Private _ImportAudioWallStartCart As Integer = 1

    Public Property ImportAudioWallStartCart As Integer
        Get
            Return _ImportAudioWallStartCart
        End Get
        Set(value As Integer)
            If Not _ImportAudioWallStartCart.Equals(value) Then
                _ImportAudioWallStartCart = value
                NotifyPropertyChanged(NameOf(ImportAudioWallStartCart))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Last media id of a partial import. The constructor or the Myriad4 setter replaces the
    ''' initial 0.
    ''' </summary>
    Private _ImportAudioWallEndCart As Integer = 0

    Public Property ImportAudioWallEndCart As Integer
        Get
            Return _ImportAudioWallEndCart
        End Get
        Set(value As Integer)
            If Not _ImportAudioWallEndCart.Equals(value) Then
                _ImportAudioWallEndCart = value
                NotifyPropertyChanged(NameOf(ImportAudioWallEndCart))
            End If
        End Set
    End Property

    ''' <summary>
    ''' CanStartUpgrade is re-queried only when RaiseCanExecuteChanged is called. The ImportActive
    ''' setter, CheckForIssues, the Myriad4 setter and the menu imports do that explicitly.
    ''' </summary>
    Public Property StartUpgradeCommand As DelegateCommand =
            New DelegateCommand(
                AddressOf StartUpgrade,
                AddressOf CanStartUpgrade)

    ''' <summary>The media ids to import: as for PlayoutONE, 1 to MaxMediaId when 'Import everything' is checked, else the range typed.</summary>
    Private Function ImportMediaRangeParams() As SourcePlayoutSystemBase.ImportMediaParams
        ' With 'Import everything' checked and a MaxMediaId of 9999, the range is 1 to 9999.
        ' Unchecked with start 100 and end 250, it is 100 to 250, passed on unchanged.
        If Me.ImportEntireAudioWall Then Return New SourcePlayoutSystemBase.ImportMediaParams() With {.StartMediaID = 1, .EndMediaID = Me.MyriadDatabase.MaxMediaId}
        Return New SourcePlayoutSystemBase.ImportMediaParams() With {.StartMediaID = Me.ImportAudioWallStartCart, .EndMediaID = Me.ImportAudioWallEndCart}
    End Function

    ''' <summary>
    ''' A running import disables Start Upgrade, as does a Myriad4 source with no v4 system
    ''' configured. Outstanding v4 issues are checked inside ImportV4AudioWallAsync instead.
    ''' </summary>
    Private Function CanStartUpgrade() As Boolean
        ' Reads the field directly, so the check also covers the menu imports, which set
        ' _ImportActive without going through the property.
        If _ImportActive Then
            Return False
        End If
        ' Other sources need no pre-configured object at this point; their routines prompt for, or
        ' check, a data source when started.
        If Me.SelectedSourceSystem = SourceSystemEnum.Myriad4 AndAlso Me.Myriad4 Is Nothing Then
            Return False
        End If

        Return True
    End Function

    Private _ImportActive As Boolean

    Public Property ImportActive As Boolean
        Get
            Return _ImportActive
        End Get
        Set(value As Boolean)
            If Not _ImportActive.Equals(value) Then
                _ImportActive = value
                ' Because the setter raises CanExecuteChanged itself, a routine that goes through
                ' this property disables Start Upgrade on entry. Its Finally block re-enables it
                ' by resetting the flag.
                Me.StartUpgradeCommand.RaiseCanExecuteChanged()
                NotifyPropertyChanged(NameOf(ImportActive))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Progress callback shared by all the imports that set it. Each String value is copied into
    ''' the application log under 'AudioWallImport', other value types are ignored, and the result
    ''' is always False.
    ''' </summary>
    Private Function ImportProgressCallback(sender As ProgressClass,
                                            value As Object) As Boolean
        Dim s As String = TryCast(value, String)
        If s IsNot Nothing Then
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "AudioWallImport",
                                          s)
        End If
        Return False
    End Function

    Private Sub FileExitMenu_Click(sender As Object,
                                   e As RoutedEventArgs) _
        Handles FileExitMenu.Click
        Windows.Application.Current.Shutdown()
    End Sub

    Private Sub MainWindow_Closing(sender As Object,
                                   e As ComponentModel.CancelEventArgs) _
        Handles Me.Closing
        ' Cancelling here keeps the window, and so the application, alive while the busy flag is
        ' set. Closing works again once the running import clears it.
        If _ImportActive Then
            e.Cancel = True
            MessageBox.Show("You cannot close the Upgrade tool while it is importing!",
                            GetApplicationTitle(),
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
            Exit Sub
        End If
        ' Clearing Myriad4 runs its setter, which refreshes the commands and raises its change
        ' notification before the window goes.
        If Myriad4 IsNot Nothing Then
            Myriad4 = Nothing
        End If
    End Sub

    Private Sub VersionHistoryMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles VersionHistoryMenuItem.Click
        ' forceDisplay True skips the registry setting, so the page always opens from the menu.
        Me.DisplayVersionHistoryInformation(forceDisplay:=True)
    End Sub

    Private Sub DisplayVersionHistoryInformation(forceDisplay As Boolean)
        ' The page lives in a Docs folder beside the executable. Its last write time serves as the
        ' marker for whether it has changed since it was last shown.
        Dim filename As String = $"{My.Application.Info.DirectoryPath}\Docs\MyriadUpgradeUtility6VersionHistory.html"
        ' Any error while reading the file time, the registry or the settings is swallowed, so
        ' this step never stops startup.
        Try
            ' GetLastWriteTimeUtc doesn't throw for a missing file but returns a fixed earliest
            ' timestamp, so a missing page still reaches the display decision.
            Dim modifiedDateUtc As DateTime = IO.File.GetLastWriteTimeUtc(filename)
            Dim displayVersionInfo As Boolean = forceDisplay
            If Not displayVersionInfo Then
                ' Reads the DWORD ShowVersionHistoryOnStartup from HKEY_LOCAL_MACHINE under
                ' SharedSettings.SharedHkcuRegistryKeyBase, falling back to 1 when it is absent. A
                ' value that matches none of the three cases leaves the page closed.
                Dim getVersionHistoryOnStartup = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE,
                                                                     SharedSettings.SharedHkcuRegistryKeyBase,
                                                                     "ShowVersionHistoryOnStartup", 1)

                Select Case getVersionHistoryOnStartup
                    Case BRRegistry.GetVersionHistoryOnStartup.GetVersionHistoryOnStartupOff
                        displayVersionInfo = False
                    Case BRRegistry.GetVersionHistoryOnStartup.GetVersionHistoryOnStartupWhenChanged
                        ' The stored setting is forced to the Utc kind so it compares with the UTC
                        ' file time. The page opens only when the file is more than two seconds
                        ' newer: stored 10:00:00 with file 10:00:01 stays closed, file 10:00:03
                        ' opens.
                        Dim LastModifiedDateUtc As DateTime = DateTime.SpecifyKind(My.Settings.LastVersionInformationDateUtc, DateTimeKind.Utc)
                        If modifiedDateUtc > LastModifiedDateUtc.AddSeconds(2) Then displayVersionInfo = True
                    Case BRRegistry.GetVersionHistoryOnStartup.GetVersionHistoryOnStartupAlways
                        displayVersionInfo = True
                End Select
            End If

            ' The timestamp is saved even when Process.Start fails, so in the 'when changed' mode
            ' the same file is not offered again at the next startup.
            If displayVersionInfo Then
                Try
                    Process.Start(filename)
                Catch ex As Exception
                End Try
                My.Settings.LastVersionInformationDateUtc = modifiedDateUtc
                My.Settings.Save()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CommandLineOptionsMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles CommandLineOptionsMenuItem.Click
        ' Process.Start hands the .html path to the shell, which opens it with its associated
        ' program; any failure, including a missing file, is ignored.
        Dim filename As String = $"{My.Application.Info.DirectoryPath}\Docs\Myriad Upgrade Utility v6 Command Line Options.html"
        Try
            Dim modifiedDate As Date = IO.File.GetLastWriteTimeUtc(filename)
            Try
                Process.Start(filename)
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CreateCommandLineOptionsMenuItem_Click(sender As Object,
                                                       e As RoutedEventArgs) Handles _
        CreateCommandLineOptionsMenuItem.Click
        ' The command line names the running executable by its assembly name in the application
        ' directory.
        Dim applicationPath As String =
                IO.Path.Combine(My.Application.Info.DirectoryPath,
                                $"{My.Application.Info.AssemblyName}.exe")

        ' The text file begins with instructions and two optional switches, followed by one line
        ' of the form '<exe path> <switches>'.
        Dim sb As New Text.StringBuilder(
            "The command line required to do this import is shown below." & vbCrLf)
        sb.AppendLine()
        sb.AppendLine("Note: after testing, you may want to append some of the following options:")
        sb.AppendLine()
        sb.AppendLine("          /Silent         : Prevents any message boxes from being shown")
        sb.AppendLine("          /NoPrevCheck    : Allows the Upgrade Utility to run even if it is already running")
        sb.AppendLine()

        ' Switches are added in a fixed order: /debug, /Profile, /Database, the cart range, the
        ' source switch, then /Quit. With no debug, no multiple profiles, database Station, start
        ' 100, end 250 and the PlayoutONE source, the result is /Database="Station" /StartCart=100
        ' /EndCart=250 /ImportPlayoutONE /Quit.
        Dim clol As New List(Of String)

        If BRDebug.DebugEnabled Then
            clol.Add("/debug")
        End If
        ' The profile switch appears only when multiple profiles are enabled. The profile and
        ' database values are wrapped in double quotes so names containing spaces stay one
        ' argument.
        If New Profiles().IsMultiProfilesEnabled Then clol.Add($"/Profile=""{My.Application.SharedSettings.ProfileName}""")
        clol.Add($"/Database=""{My.Application.MyriadDatabase.DatabaseName}""")
        ' The cart switches are written only for a partial import, read from the backing fields
        ' and formatted through ToInvariantString. With 'Import everything' checked, no range is
        ' written.
        If Not Me.ImportEntireAudioWall Then
            clol.Add($"/StartCart={ToInvariantString(Me._ImportAudioWallStartCart)}")
            clol.Add($"/EndCart={ToInvariantString(Me._ImportAudioWallEndCart)}")
        End If

        Select Case Me.SelectedSourceSystem
            Case SourceSystemEnum.Myriad4
                clol.Add("/ImportAudioWall")

            Case SourceSystemEnum.FortyTwoNet
                clol.Add("/Import42Net")
                ' The server override is added only once a data source has been chosen. The CType
                ' expects that source to be the FortyTwoNet kind, and AddStringSection2 builds the
                ' switch from its SqlConnectionSettings.ServerNameInstance.
                If Me.SourcePlayoutDataSource IsNot Nothing Then
                    With CType(Me.SourcePlayoutDataSource, FortyTwoNetPlayoutSystem.ImportDataSourceInfoFortyTwoNet)
                        clol.Add(AddStringSection2("",
                                                   "/SqlServerOverride",
                                                   .SqlConnectionSettings.ServerNameInstance,
                                                   "=",
                                                   False,
                                                   " "))
                    End With
                End If

            Case SourceSystemEnum.PlayoutONE
                clol.Add("/ImportPlayoutONE")

            Case SourceSystemEnum.EncoDAD
                clol.Add("/ImportEncoDAD")

            Case SourceSystemEnum.Dalet
                clol.Add("/ImportDaletSQLAnywhere")

        End Select

        clol.Add("/Quit")

        sb.AppendLine($"{applicationPath} {String.Join(" ", clol.ToArray)}")

        ' The text goes to a fixed file name in the temp folder, overwritten on each use, and is
        ' then opened with its associated program.
        Dim clfd As String = IO.Path.Combine(IO.Path.GetTempPath(),
                                             "MyriadUpdateUtil5CommandLineExample.txt")
        Try
            IO.File.WriteAllText(clfd,
                                 sb.ToString)
            Try
                Process.Start(clfd)
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' If the file cannot be written, the same text is shown in a message box instead; a
            ' failure to open the written file is ignored.
            MessageBox.Show(sb.ToString,
                            GetApplicationTitle,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End Try
    End Sub

    Private Sub FQAHyperlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs) Handles FQAHyperlink.RequestNavigate
        Try
            ' Opens the link's target through the shell; failures are swallowed.
            Process.Start(e.Uri.ToString())
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MediaWallBrowserMenuItem_Click(sender As Object,
                                               e As RoutedEventArgs) _
        Handles MediaWallBrowserMenuItem.Click
        ' Opens the shared media browser on the current database, owned by this window and given
        ' the Audio content type.
        DbCoreUIShared.ShowSharedMediaBrowser(My.Application.MyriadDatabase,
                                              0,
                                              Nothing,
                                              Me,
                                              0,
                                              MediaContentTypesEnum.Audio)
    End Sub

    Private Async Sub ImportAWCategoriesMenuItem_Click(sender As Object, e As RoutedEventArgs) Handles ImportAWCategoriesMenuItem.Click
        ' Without a configured v4 system, the import stops with a warning before anything in the
        ' destination is changed.
        If Myriad4 Is Nothing Then
            MessageBox.Show("You will need to complete the configuration of Myriad v4 and restart this tool before you can continue!",
                            GetApplicationTitle,
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' The question defaults to No, so pressing Enter cancels; only an explicit Yes continues.
        If MessageBox.Show($"Are you sure you want to import the Categories from the v4 AudioWall into Myriad v6?{vbCrLf}{vbCrLf}This may overwrite any categories you have already setup in your v6 Database",
                           GetApplicationTitle,
                           MessageBoxButton.YesNo,
                           MessageBoxImage.Question,
                           MessageBoxResult.No) = MessageBoxResult.No Then
            Exit Sub
        End If

        ' The field is set directly rather than through ImportActive, so no ImportActive change
        ' notification goes out. The explicit RaiseCanExecuteChanged is what disables Start
        ' Upgrade, and the flag also blocks closing the window.
        _ImportActive = True
        Me.StartUpgradeCommand.RaiseCanExecuteChanged()

        ' A single-line progress window with Cancel, logging text messages through
        ' ImportProgressCallback. It is owned by this window and shown modelessly, so the awaits
        ' below leave the UI responsive.
        Dim progressBarWindow As New ProgressBarWindow
        With progressBarWindow.Progress
            .MultiLine = False
            .ProgressCallback = AddressOf ImportProgressCallback
            .ShowSuccess = True
            .MultiLineCaption = "Importing v4 AudioWall Categories..."
            .ShowCancel = True
        End With
        progressBarWindow.Owner = Me
        progressBarWindow.Show()

        Dim sdb As MyriadDatabase =
                My.Application.MyriadDatabase

        Dim existingCategories As List(Of StationAttribute)

        ' first we need to remove any unused categories
        ' so we can easily tell which new ones have been added since importing has to be run more than once per profile
        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                      "AudioWallImport",
                                      "Removing any existing unused Song categories")

        ' Reads only the Song category attributes of the application's station; the final False
        ' argument is passed unchanged to both the read and the later usage count.
        existingCategories =
            Await sdb.ReadStationAttributesAsync(My.Application.StationId,
                                                 MediaItemTypes.Song,
                                                 AttributeTypeInfo.AttributesTypeEnum.Category,
                                                 False)

        If existingCategories IsNot Nothing Then
            If existingCategories.Count > 0 Then
                For Each a As StationAttribute In existingCategories
                    ' A category is deleted only when its usage count is zero or less. Of
                    ' categories used by 12, 0 and 3 items, only the second goes. Only successful
                    ' deletions are logged, and the loop continues past any that fail.
                    If sdb.ReadItemCountUsingStationAttribute(My.Application.StationId,
                                                              a.ItemType,
                                                              a.AttributeType,
                                                              a.AttributeNumber,
                                                              False) <= 0 Then
                        If Await sdb.DeleteStationAttributeAsync(a, False) Then
                            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                                          "AudioWallImport",
                                                          $"Removed existing unused Song category '{a.Description}'")
                        End If
                    End If
                Next a
            End If
        End If
        sdb = Nothing

        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                      "AudioWallImport",
                                      "Beginning import of v4 AudioWall Song Categories")

        ' Task.Run unwraps the async lambda, so importResult completes with the Boolean from
        ' ImportAttributeNamesAsync. The import starts on a thread-pool thread instead of the UI
        ' thread.
        Dim importResult As Task(Of Boolean) = Task.Run(Async Function() Await Me.Myriad4.ImportAttributeNamesAsync(Me, Me.SourcePlayoutDataSource))
        Await importResult

        ' The progress window closes whatever the result. False is logged as a cancellation and
        ' shows no message box.
        progressBarWindow.Close()
        progressBarWindow = Nothing

        If importResult.Result Then
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "AudioWallImport",
                                          "Finished import of v4 AudioWall Categories")
            MessageBox.Show("The Categories from the v4 AudioWall were imported",
                            GetApplicationTitle(),
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        Else
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "AudioWallImport",
                                          "Import of v4 AudioWall Categories cancelled")
        End If

        ' Clears the busy flag the same way it was set, then re-enables Start Upgrade.
        _ImportActive = False
        Me.StartUpgradeCommand.RaiseCanExecuteChanged()

    End Sub

    Private Async Sub ImportDbSettingsMenuItem_Click(sender As Object,
                                                     e As RoutedEventArgs) _
        Handles ImportDbSettingsMenuItem.Click
        If Myriad4 Is Nothing Then
            MessageBox.Show("You will need to complete the configuration of Myriad v4 and restart this tool before you can continue!",
                            GetApplicationTitle,
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' The picker lists Station4Database databases on the server of the current connection,
        ' with editing off and nothing preselected. A blank or whitespace result means the user
        ' backed out, and nothing else happens.
        Dim params As Common6.UI.SelectDatabaseParams =
                New Common6.UI.SelectDatabaseParams With {
                    .SelectedDatabase = "",
                    .AllowEditing = False}
        Dim sqlconn As String =
                My.Application.MyriadDatabase.FileLocations.SqlConnectionSettings.ConnectionString
        Dim station As String =
                SelectDatabaseWindow.Show(Me,
                                          sqlconn,
                                          DatabaseDescription.DatabaseTypeEnum.Station4Database,
                                          "Select database",
                                          params)
        If String.IsNullOrWhiteSpace(station) Then Exit Sub

        ' Defaults to No, like the other confirmations.
        If MessageBox.Show($"Are you sure you want to import the Settings from the Myriad v4 Station Database '{station}' into the Myriad v6 Database?{vbCrLf}{vbCrLf}This will overwrite some settings you may have already setup in your v6 Database",
                           GetApplicationTitle(),
                           MessageBoxButton.YesNo,
                           MessageBoxImage.Question,
                           MessageBoxResult.No) =
           MessageBoxResult.No Then
            Exit Sub
        End If

        _ImportActive = True
        Me.StartUpgradeCommand.RaiseCanExecuteChanged()

        Dim progressBarWindow As New ProgressBarWindow
        With progressBarWindow.Progress
            .MultiLine = False
            .ProgressCallback = AddressOf ImportProgressCallback
            .ShowSuccess = True
            .MultiLineCaption = "Importing v4 Station Database Settings..."
            .ShowCancel = True
        End With
        progressBarWindow.Owner = Me
        progressBarWindow.Show()

        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                      "DatabaseImport",
                                      "Beginning import of v4 Station Database Settings")

        Dim sdb As MyriadDatabase =
                My.Application.MyriadDatabase

        ' Starts as False, so an exception while opening the connection or importing is reported
        ' as 'could not be imported' once the Finally block has run.
        Dim importResult As Boolean = False
        Try
            Using sc As SqlClient.SqlConnection =
                    New SqlClient.SqlConnection($"{sqlconn}Initial Catalog='{station}';")
                Await sc.OpenAsync()
                ' Receives the open connection to the v4 database and the destination database;
                ' its Boolean result decides which closing message is shown.
                importResult = Await Myriad4.ImportDatabaseSettingsAsync(sc, sdb)
            End Using
        Catch ex As Exception
            ' The exception is reported here and importResult stays False.
            BRDebug.ReportError("importing the v4 Station Database Settings",
                                ex,
                                False)
        Finally
            ' Runs on both paths, closing the progress window and clearing the busy flag before
            ' any result box appears.
            progressBarWindow.Close()
            progressBarWindow = Nothing
            _ImportActive = False
            Me.StartUpgradeCommand.RaiseCanExecuteChanged()
        End Try

        ' The 'Finished' line is logged even after a failure; only the message box tells success
        ' from failure.
        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                      "DatabaseImport",
                                      "Finished import of v4 Station Database Settings")
        If importResult Then
            MessageBox.Show($"The v4 Database Settings were successfully imported",
                            GetApplicationTitle(),
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        Else
            MessageBox.Show($"The v4 Database Settings could not be imported",
                            GetApplicationTitle(),
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
        End If
    End Sub

    Private Async Sub StartUpgrade()
        ' Dispatches on the source selected at startup. Each routine gets silentMode False, so
        ' confirmations and result boxes are shown; any other enum value makes the command do
        ' nothing.
        Select Case Me.SelectedSourceSystem
            Case SourceSystemEnum.PlayoutONE
                Await Me.UpgradePlayoutOneAsync(False)

            Case SourceSystemEnum.FortyTwoNet
                Await Me.UpgradeFortyTwoNetAsync(False)

            Case SourceSystemEnum.Dalet
                Await Me.UpgradeDaletAsync(False)

            Case SourceSystemEnum.EncoDAD
                Await Me.UpgradeEncoDADAsync(False)

            Case SourceSystemEnum.PlayItLive
                Await Me.UpgradePlayItLiveAsync(False)

            Case SourceSystemEnum.mAirList
                Await Me.UpgradeMAirListAsync(False)

            Case SourceSystemEnum.RCSSelector
                Await Me.UpgradeRCSSelectorAsync(False)

            Case SourceSystemEnum.Myriad4
                Await Me.ImportV4AudioWallAsync(False)
        End Select

    End Sub

    ''' <summary>
    ''' Returns True when the import ran with a count of zero or more. Returns False on a failed
    ''' check, a declined confirmation, an exception or a negative result.
    ''' </summary>
    Public Async Function ImportV4AudioWallAsync(ByVal silentMode As Boolean) As Task(Of Boolean)


        ' Issues found by CheckForUpgradeIssues block the import entirely; the message gives the
        ' number still listed.
        If Me.Myriad4.UpgradeIssues.Count > 0 Then
            MessageBox.Show($"There are {Me.Myriad4.UpgradeIssues.Count} issue(s) that need to be resolved before you can import the Myriad v4 AudioWall",
                            GetApplicationTitle,
                            MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
            Return False
        End If

        ' Range checks apply only to a partial import. Both ends must pass IsMediaIdValid and
        ' start may not exceed end, so start 100 with end 100 imports one cart, while start 250
        ' with end 100 is refused.
        If Not Me.ImportEntireAudioWall Then
            If Not Me.MyriadDatabase.IsMediaIdValid(Me.ImportAudioWallStartCart) Then
                MessageBox.Show($"You must select a valid cart to start importing from!",
                                GetApplicationTitle,
                                MessageBoxButton.OK,
                                MessageBoxImage.Exclamation)
                Return False
            End If
            If Not Me.MyriadDatabase.IsMediaIdValid(Me.ImportAudioWallEndCart) Then
                MessageBox.Show($"You must select a valid cart to import up to!",
                                GetApplicationTitle,
                                MessageBoxButton.OK,
                                MessageBoxImage.Exclamation)
                Return False
            End If
            If Me.ImportAudioWallStartCart > Me.ImportAudioWallEndCart Then
                MessageBox.Show($"Your 'Start' cart number ({Me.ImportAudioWallStartCart}) is higher than your 'End' cart number ({Me.ImportAudioWallEndCart})!",
                                GetApplicationTitle,
                                MessageBoxButton.OK,
                                MessageBoxImage.Exclamation)
                Return False
            End If
        End If
        If Not silentMode Then
            ' In silent mode this confirmation is skipped and the import goes straight ahead.
            If MessageBox.Show($"Are you sure you want to import all the Carts on the v4 AudioWall into Myriad v6?{vbCrLf}{vbCrLf}This may overwrite any content you have already added to your v6 MediaWall",
                               GetApplicationTitle,
                               MessageBoxButton.YesNo,
                               MessageBoxImage.Question,
                               MessageBoxResult.No) = MessageBoxResult.No Then
                Return False
            End If
        End If

        ' The property setter already raises CanExecuteChanged. From here on, the Finally block
        ' below is what clears the flag, whatever the outcome.
        Me.ImportActive = True
        Me.StartUpgradeCommand.RaiseCanExecuteChanged()

        ' This token source is handed both to the progress window and, as its token, to the
        ' importer through ImportParams.
        Dim cts As New System.Threading.CancellationTokenSource()
        Dim progressBarWindow As New ProgressBarWindow
        With progressBarWindow.Progress
            .MultiLine = True
            .ProgressCallback = AddressOf ImportProgressCallback
            .ShowSuccess = True
            .MultiLineCaption = "Importing v4 AudioWall..."
            .ShowCancel = True
            .CancellationTokenSource = cts
        End With
        progressBarWindow.Owner = Me
        progressBarWindow.Show()

        MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                      "AudioWallImport",
                                      "Beginning import of v4 AudioWall")

        ' The data source reports through the progress window's Progress object; the backing field
        ' is written directly, without a change notification.
        Me._SourcePlayoutDataSource.Progress = progressBarWindow.Progress

        ' The start and end values are copied even for a full import; both travel to the importer
        ' together with ImportEntireAudiowall.
        Dim importParams As Myriadv4PlayoutSystem.ImportParams = New Myriadv4PlayoutSystem.ImportParams
        importParams.ImportEntireAudiowall = Me.ImportEntireAudioWall
        importParams.StartMediaID = Me.ImportAudioWallStartCart
        importParams.EndMediaID = Me.ImportAudioWallEndCart
        importParams.CancellationToken = cts.Token

        Dim importResult As Task(Of Integer) = Nothing
        Try
            ' The last argument is My.Application.CmdLineSilent rather than this method's
            ' silentMode, so what the importer receives follows the command-line flag, not the
            ' parameter.
            importResult =
                    Me.Myriad4.ImportMediaItemsAsync(Me,
                                                     Me.SourcePlayoutDataSource,
                                                     importParams,
                                                     My.Application.CmdLineSilent)
            Await importResult
        Catch ex As Exception
            BRDebug.ReportError("importing the v4 AudioWall",
                                ex,
                                silentMode)
            ' Returning from the Catch still runs Finally, so the progress window closes and
            ' ImportActive clears before False is returned.
            Return False
        Finally
            progressBarWindow.Close()
            progressBarWindow = Nothing
            Me.ImportActive = False
        End Try

        ' A result of zero or more is a cart count: 1 picks the singular message, while 0 and 2 or
        ' more get the plural. A negative value is logged as a cancellation with no message box.
        If importResult.Result >= 0 Then
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "AudioWallImport",
                                          "Finished import of v4 AudioWall")
            If Not silentMode Then
                If importResult.Result = 1 Then
                    MessageBox.Show($"{importResult.Result.ToString} Cart from the v4 AudioWall was successfully imported",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                Else
                    MessageBox.Show($"{importResult.Result.ToString} Carts from the v4 AudioWall were successfully imported",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                End If
            End If
        Else
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "AudioWallImport",
                                          "Import of v4 AudioWall cancelled")
        End If

        Return importResult.Result >= 0
    End Function

    Friend Async Function UpgradeFortyTwoNetAsync(ByVal silentMode As Boolean) As Task
        Dim progressBarWindow As ProgressBarWindow = Nothing
        Dim fortyTwoNetSource As FortyTwoNetPlayoutSystem
        Dim fortyTwoNetSystem As FortyTwoNetPlayoutSystem
        Try
            ' Set inside the Try so the Finally block clears it on every exit, including each Exit
            ' Function below.
            Me.ImportActive = True
            ' An existing FortyTwoNet system is reused as is, which relies on
            ' SourcePlayoutDataSource having been set with it. Otherwise a new system prompts for
            ' a data source, and anything but the FortyTwoNet data-source kind ends the routine
            ' without a message.
            If TypeOf Me.SourcePlayoutSystem Is FortyTwoNetPlayoutSystem Then
                fortyTwoNetSource = CType(Me.SourcePlayoutSystem,
                                          FortyTwoNetPlayoutSystem)
            Else
                fortyTwoNetSource = New FortyTwoNetPlayoutSystem()
                Dim dataSource As SourcePlayoutSystemBase.ImportDataSourceInfoBase = Await fortyTwoNetSource.PromptForDataSourceAsync(Me, silentMode)
                If dataSource Is Nothing OrElse
                    Not TypeOf dataSource Is FortyTwoNetPlayoutSystem.ImportDataSourceInfoFortyTwoNet Then
                    Exit Function
                End If
                ' Storing the prompted data source on the window makes it available to the later
                ' steps and to the command-line generator.
                Me.SourcePlayoutDataSource = dataSource

            End If

            fortyTwoNetSystem = fortyTwoNetSource

            If Not silentMode Then
                If MessageBox.Show($"Are you sure you want to import all the Categories and Audio information from '{Me.SourcePlayoutDataSource.Caption}'",
                                   GetApplicationTitle,
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question,
                                   MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Function
                End If
            End If

            progressBarWindow = New ProgressBarWindow
            progressBarWindow.Owner = Me
            With progressBarWindow.Progress
                .MultiLineCaption = "Importing from 42 Net"
                .MultiLine = True
                .ShowSuccess = True
            End With

            ' Options are written onto the data source before any import call. The ext-id checkbox
            ' and 'Import everything' are read from the window at this moment, and a partial
            ' import sets ImportUsingDatabaseRanges.
            With CType(Me.SourcePlayoutDataSource,
                       FortyTwoNetPlayoutSystem.ImportDataSourceInfoFortyTwoNet)
                .Progress = progressBarWindow.Progress
                .ImportUsingExtIdAsMediaId = Me.FortyTwoNetImportExtIDAsMediaId.IsChecked
                .ImportUsingDatabaseRanges = Not Me.ImportEntireAudioWall
            End With

            ' Media items are imported only after attribute names succeed. A False result ends the
            ' routine without a message, and Finally still closes the progress window.
            If Not Await fortyTwoNetSystem.ImportAttributeNamesAsync(Me,
                                                                     Me.SourcePlayoutDataSource) Then
                Exit Function
            End If

            ' 'Import everything' reads every row (no range filter above).
            Dim result As Integer =
                Await fortyTwoNetSystem.ImportMediaItemsAsync(Me,
                                                              Me.SourcePlayoutDataSource,
                                                              ImportMediaRangeParams(),
                                                              silentMode)

            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "FortyTwoNetImport",
                                          "Finished import of 42 Net audio")

            ' Singular wording is used only for exactly one item; 0 gets the plural text.
            If Not silentMode Then
                If result = 1 Then
                    MessageBox.Show($"{result.ToString} audio item was successfully imported from 42 Net ",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                Else
                    MessageBox.Show($"{result.ToString} audio items were successfully imported from 42 Net ",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                End If
            End If

            fortyTwoNetSystem = Nothing
        Catch ex As Exception
            ' The exception is reported, then Finally closes the progress window if one was
            ' created and clears ImportActive.
            BRDebug.ReportError($"importing data from 42 Net",
                                ex,
                                False)
        Finally
            If progressBarWindow IsNot Nothing Then
                progressBarWindow.Close()
            End If
            Me.ImportActive = False
        End Try
    End Function


    Friend Async Function UpgradeMAirListAsync(ByVal silentMode As Boolean) As Task
        Dim platformImportDataSource As mAirListPlayoutSystem.ImportDataSourceInfoMAirList
        Dim platformSystem As mAirListPlayoutSystem
        Dim im As mAirListPlayoutSystem.mAirListImportSettings
        Dim iattributeMap As AttributeMapping
        Dim attributeMapWindow As AttributeMapWindow
        Dim attributeMap As AttributeMappingCollection
        Dim destinationCustomFields As List(Of MediaCustomFieldType)

        ' This routine never prompts for a data source. It needs SourcePlayoutSystem to already be
        ' an mAirList system and otherwise returns without a message or any change.
        platformSystem = Nothing
        If TypeOf Me.SourcePlayoutSystem Is mAirListPlayoutSystem Then
            platformSystem = CType(Me.SourcePlayoutSystem,
                                   mAirListPlayoutSystem)
        End If
        If platformSystem Is Nothing Then
            Exit Function
        End If

        ' The data source's SourceDatabase supplies the default mappings and the validation
        ' method, and later receives the accepted mappings.
        platformImportDataSource = CType(Me.SourcePlayoutDataSource,
                                         mAirListPlayoutSystem.ImportDataSourceInfoMAirList)
        ' Destination custom fields are read first so the default mapping collection can offer
        ' them as targets.
        destinationCustomFields =
            Await Me.MyriadDatabase.ReadMediaCustomFieldTypesAsync()

        attributeMap =
            Await platformImportDataSource.SourceDatabase.GetDefaultMappingCollectionAsync(Me.MyriadDatabase,
                                                                                           destinationCustomFields,
                                                                                           True)

        ' TypeNameHandling.Objects writes and reads .NET type names with each object. The same
        ' settings are used when saving below, so stored mappings read back as the same types.
        Dim jss As New JsonSerializerSettings
        jss.TypeNameHandling = TypeNameHandling.Objects

        ' Previously saved mappings are laid over the defaults by source name. Saved names with no
        ' matching source are skipped, and a destination name that no longer matches any field or
        ' attribute leaves that target as Nothing.
        If Not String.IsNullOrWhiteSpace(My.Settings.mAirListSettings) Then
            im = JsonConvert.DeserializeObject(Of mAirListPlayoutSystem.mAirListImportSettings)(My.Settings.mAirListSettings,
                                                                                                jss)
            If im IsNot Nothing Then
                For Each s In im.Mappings
                    iattributeMap = attributeMap.Mappings.FirstOrDefault(Function(m) m.Source.Name = s.SourceName)
                    If iattributeMap IsNot Nothing Then
                        iattributeMap.Destination.DestinationType = s.DestinationType
                        ' Only the target for the saved destination type is filled and the other
                        ' is cleared. A saved Field mapping named 'Title', for example, looks up
                        ' the media field 'Title' and sets MediaAttribute to Nothing.
                        Select Case iattributeMap.Destination.DestinationType
                            Case DestinationAttribute.DestinationTypeEnum.None
                                iattributeMap.Destination.MediaField = Nothing
                                iattributeMap.Destination.MediaAttribute = Nothing
                            Case DestinationAttribute.DestinationTypeEnum.Field
                                iattributeMap.Destination.MediaField =
                                    attributeMap.MediaFields.FirstOrDefault(Function(m) s.DestinationName = m.Name)
                                iattributeMap.Destination.MediaAttribute = Nothing
                            Case DestinationAttribute.DestinationTypeEnum.Attribute
                                iattributeMap.Destination.MediaField = Nothing
                                iattributeMap.Destination.MediaAttribute =
                                    attributeMap.MediaAttributes.FirstOrDefault(Function(a) s.DestinationName = a.Description)
                        End Select
                    End If
                Next s
            End If
        End If

        ' The window is given the validation method so it can call it itself; the mappings are
        ' also validated once before it opens.
        attributeMapWindow = New AttributeMapWindow(attributeMap, AddressOf platformImportDataSource.SourceDatabase.ValidateMappingsAsync) With {.Title = $"mAirList Data Mappings"}
        Await platformImportDataSource.SourceDatabase.ValidateMappingsAsync(attributeMap, True, False)
        ' Cancelling the mapping dialog ends the routine before ImportActive is set or anything is
        ' imported; accepted mappings are stored on the source database.
        If attributeMapWindow.ShowDialog() = False Then
            Exit Function
        End If
        platformImportDataSource.SourceDatabase.Mappings = attributeMap

        Dim progressBarWindow As ProgressBarWindow = Nothing
        Dim result As Integer
        Try
            ' Set inside the Try so the Finally block clears it on every later exit, including a
            ' declined confirmation.
            Me.ImportActive = True
            If Not silentMode Then
                If MessageBox.Show($"Are you sure you want to import all the Audio information from '{Me.SourcePlayoutDataSource.Caption}'",
                                   GetApplicationTitle,
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question,
                                   MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Function
                End If
            End If

            progressBarWindow = New ProgressBarWindow
            progressBarWindow.Owner = Me
            With progressBarWindow.Progress
                .MultiLineCaption = $"Importing from {Me.SourcePlayoutDataSource.Caption}"
            End With
            With progressBarWindow.Progress
                .MultiLine = True
                .ShowSuccess = True
                .ShowCancel = True
            End With
            With CType(Me.SourcePlayoutDataSource, mAirListPlayoutSystem.ImportDataSourceInfoMAirList)
                .Progress = progressBarWindow.Progress
                ' The import mode comes from the window's checkboxes in this order: media ids,
                ' then external reference, otherwise external id.
                If Me.mAirListImportIntIDAsMediaId.IsChecked Then
                    .ImportMode = mAirListDatabase.ImportModeEnum.ImportMediaIDs
                ElseIf Me.mAirListImportIntIDAsExtRef.IsChecked Then
                    .ImportMode = mAirListDatabase.ImportModeEnum.ImportExternalReference
                Else
                    .ImportMode = mAirListDatabase.ImportModeEnum.ImportExternalID
                End If
                ' /HeadersOnlyImport is searched for anywhere in the raw command line, ignoring
                ' case, so it also matches as part of a longer argument.
                If Environment.CommandLine.IndexOf("/HeadersOnlyImport",
                                                   StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .ImportAsHeadersOnly = True
                End If
            End With
            ' Initialises the source system and imports attribute names before the media items.
            ' The attribute step's result isn't checked, and it is given Nothing as its first
            ' argument.
            Await platformSystem.InitialiseAsync(Me.SourcePlayoutDataSource)
            Await platformSystem.ImportAttributeNamesAsync(Nothing,
                                                           platformImportDataSource)

            ' Task.Run unwraps the async lambda, so result is the item count; the media import
            ' starts off the UI thread.
            result =
                Await System.Threading.Tasks.Task.Run(Async Function() Await platformSystem.ImportMediaItemsAsync(Me,
                                                                                                                  Me.SourcePlayoutDataSource,
                                                                                                                  ImportMediaRangeParams(),
                                                                                                                  silentMode))
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "mAirList Import",
                                          $"Finished import of {Me.SourcePlayoutDataSource.Caption} data")
            If Not silentMode Then
                If result = 1 Then
                    MessageBox.Show($"{result.ToString} item was successfully imported from {Me.SourcePlayoutDataSource.Caption} ",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                Else
                    MessageBox.Show($"{result.ToString} items were successfully imported from {Me.SourcePlayoutDataSource.Caption} ",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                End If
            End If

            ' Mappings are saved only when at least one item was imported, so a run that imports
            ' nothing keeps the previous settings.
            If result > 0 Then
                ' Save the mappings to the settings
                Dim ImportSettings As New mAirListPlayoutSystem.mAirListImportSettings

                ' Each mapping is stored as names rather than objects: the source name, the
                ' destination type, and the field name or attribute description. These are the
                ' names the loading loop above looks up.
                ImportSettings.DatabaseFile = platformImportDataSource.SourceDatabasePath
                For Each a As AttributeMapping In platformImportDataSource.SourceDatabase.Mappings.Mappings
                    Dim m As New mAirListPlayoutSystem.AttributeMappingSetting
                    m.SourceName = a.Source.Name
                    m.DestinationType = a.Destination.DestinationType
                    Select Case a.Destination.DestinationType
                        Case DestinationAttribute.DestinationTypeEnum.None
                            m.DestinationName = Nothing
                        Case DestinationAttribute.DestinationTypeEnum.Field
                            m.DestinationName = a.Destination.MediaField.Name
                        Case DestinationAttribute.DestinationTypeEnum.Attribute
                            m.DestinationName = a.Destination.MediaAttribute.Description
                    End Select
                    ImportSettings.Mappings.Add(m)
                Next a
                ' Serialised with the same type-name settings used when reading, then written to
                ' the user settings at once.
                My.Settings.mAirListSettings = JsonConvert.SerializeObject(ImportSettings,
                                                                           jss)
                My.Settings.Save()

            End If

        Catch ex As Exception
            BRDebug.ReportError($"importing data from {Me.SourcePlayoutDataSource.Caption}",
                                ex,
                                False)
        Finally
            If progressBarWindow IsNot Nothing Then
                progressBarWindow.Close()
            End If
            Me.ImportActive = False
        End Try
    End Function


    Friend Async Function UpgradeDaletAsync(ByVal silentMode As Boolean) As Task
        Dim daletSource As DaletPlayoutSystem
        Dim daletSystem As DaletPlayoutSystem
        Dim progressBarWindow As ProgressBarWindow = Nothing

        Try
            ' Set first inside the Try so Finally clears it on every exit; the reuse-or-prompt
            ' step below accepts only the Dalet data-source kind.
            Me.ImportActive = True
            If TypeOf Me.SourcePlayoutSystem Is DaletPlayoutSystem Then
                daletSource = CType(Me.SourcePlayoutSystem,
                                    DaletPlayoutSystem)
            Else
                daletSource = New DaletPlayoutSystem()
                Dim dataSource As SourcePlayoutSystemBase.ImportDataSourceInfoBase = Await daletSource.PromptForDataSourceAsync(Me, silentMode)
                If dataSource Is Nothing OrElse
                    Not TypeOf dataSource Is DaletPlayoutSystem.ImportDataSourceInfoDalet Then
                    Exit Function
                End If
                Me.SourcePlayoutDataSource = dataSource
            End If

            daletSystem = daletSource
            If Not silentMode Then
                If MessageBox.Show($"Are you sure you want to import all the Audio information from '{Me.SourcePlayoutDataSource.Caption}'",
                                  GetApplicationTitle,
                                  MessageBoxButton.YesNo,
                                  MessageBoxImage.Question,
                                  MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Function
                End If
            End If

            Dim result As Integer = 0
            progressBarWindow = New ProgressBarWindow
            progressBarWindow.Owner = Me
            With progressBarWindow.Progress
                .MultiLineCaption = "Importing from Dalet"
            End With
            With progressBarWindow.Progress
                .MultiLine = True
                .ShowSuccess = True
                .ShowCancel = True
            End With
            ' The Dalet options are copied from the window: the sound-path and outro-timing
            ' checkboxes, ImportAllDaletAudioTitles from 'Import everything', and headers-only
            ' from the command-line switch.
            With CType(Me.SourcePlayoutDataSource, DaletPlayoutSystem.ImportDataSourceInfoDalet)
                .Progress = progressBarWindow.Progress
                .UseDaletSoundPaths = Me.DaletImportUseDaletSoundPaths.IsChecked
                .PreserveDaletOutroTiming = Me.DaletImportPreserveDaletOutroTiming.IsChecked
                .ImportAllDaletAudioTitles = Me.ImportEntireAudioWall
                If Environment.CommandLine.IndexOf("/HeadersOnlyImport",
                                                   StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    .ImportAsHeadersOnly = True
                End If
            End With

            ' Runs the media import through Task.Run without an attribute-name step first, and
            ' ImportMediaRangeParams supplies the range.
            result =
                    Await System.Threading.Tasks.Task.Run(Async Function() Await daletSystem.ImportMediaItemsAsync(Me,
                                                                                                                   Me.SourcePlayoutDataSource,
                                                                                                                   ImportMediaRangeParams(),
                                                                                                                   silentMode))
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "DaletSqlAnywhereImport",
                                          "Finished import of Dalet data")
            If Not silentMode Then
                If result = 1 Then
                    MessageBox.Show($"{result.ToString} audio item was successfully imported from Dalet ",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                Else
                    MessageBox.Show($"{result.ToString} audio items were successfully imported from Dalet ",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                End If
            End If
        Catch ex As Exception
            BRDebug.ReportError($"importing data from Dalet",
                                ex,
                                False)
        Finally
            If progressBarWindow IsNot Nothing Then
                progressBarWindow.Close()
            End If
            Me.ImportActive = False
        End Try
    End Function


    Friend Async Function UpgradePlayoutOneAsync(ByVal silentMode As Boolean) As Task
        Dim platformSystem As PlayoutOnePlayoutSystem
        Dim platformSource As PlayoutOnePlayoutSystem
        Dim progressBarWindow As ProgressBarWindow = Nothing
        Try
            ' As in the other routines, the flag is set inside the Try; an existing PlayoutOne
            ' system is reused, otherwise a new one prompts for its data source.
            Me.ImportActive = True
            If TypeOf Me.SourcePlayoutSystem Is PlayoutOnePlayoutSystem Then
                platformSource = CType(Me.SourcePlayoutSystem,
                                       PlayoutOnePlayoutSystem)
            Else
                platformSource = New PlayoutOnePlayoutSystem()
                Dim dataSource As SourcePlayoutSystemBase.ImportDataSourceInfoBase = Await platformSource.PromptForDataSourceAsync(Me, silentMode)
                If dataSource Is Nothing OrElse
                    Not TypeOf dataSource Is PlayoutOnePlayoutSystem.ImportDataSourceInfoPlayoutOne Then
                    Exit Function
                End If
                Me.SourcePlayoutDataSource = dataSource
            End If

            platformSystem = platformSource
            If Not silentMode Then
                If MessageBox.Show($"Are you sure you want to import all the Categories and Audio information from '{Me.SourcePlayoutDataSource.Caption}'",
                                   GetApplicationTitle(),
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question,
                                   MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Function
                End If
            End If

            progressBarWindow = New ProgressBarWindow
            progressBarWindow.Owner = Me
            With progressBarWindow.Progress
                .MultiLineCaption = "Importing from PlayoutONE"
                .MultiLine = True
                .ShowSuccess = True
            End With

            With CType(Me.SourcePlayoutDataSource, PlayoutOnePlayoutSystem.ImportDataSourceInfoPlayoutOne)
                .Progress = progressBarWindow.Progress
                .ImportUsingDatabaseRanges =
                    Me.P1ImportUidAsExtRef.IsChecked
            End With
            ' A failed attribute-name import doesn't end the routine by itself. The user is asked
            ' whether to continue, and anything but Yes, including closing the box, stops before
            ' any media items are imported.
            If Not Await platformSystem.ImportAttributeNamesAsync(Me,
                                                                  Me.SourcePlayoutDataSource) Then
                If MessageBox.Show("Do you want to continue with starting the import of Playout One's audio items?",
                                   GetApplicationTitle,
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question,
                                   MessageBoxResult.No) <> MessageBoxResult.Yes Then
                    Exit Function
                End If
            End If
            ' The range is built inline with the same rule as ImportMediaRangeParams: 1 to
            ' MaxMediaId for a full import, otherwise the typed start and end.
            Dim startMediaId As Integer = 1
            Dim endMediaId As Integer = Me.MyriadDatabase.MaxMediaId
            If Not Me.ImportEntireAudioWall Then
                startMediaId = Me.ImportAudioWallStartCart
                endMediaId = Me.ImportAudioWallEndCart
            End If
            Dim importResult As Integer =
                    Await platformSystem.ImportMediaItemsAsync(Me,
                                                               Me.SourcePlayoutDataSource,
                                                               New SourcePlayoutSystemBase.ImportMediaParams() With {
                                                                    .StartMediaID = startMediaId,
                                                                    .EndMediaID = endMediaId},
                                                               silentMode)
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "PlayoutONEImport",
                                          "Finished import of PlayoutONE audio")
            If Not silentMode Then
                If importResult = 1 Then
                    MessageBox.Show($"{importResult.ToString} audio item was successfully imported from PlayoutONE ",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                Else
                    MessageBox.Show($"{importResult.ToString} audio items were successfully imported from PlayoutONE ",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                End If
            End If

            platformSystem = Nothing
        Catch ex As Exception
            BRDebug.ReportError($"importing data from PlayoutONE",
                                ex,
                                False)
        Finally
            If progressBarWindow IsNot Nothing Then
                progressBarWindow.Close()
            End If
            Me.ImportActive = False
        End Try
    End Function

    Friend Async Function UpgradeEncoDADAsync(ByVal silentMode As Boolean) As Task
        Dim encobject As EncoDADPlayoutSystem
        Dim platformSystem As EncoDADPlayoutSystem
        Dim progressBarWindow As ProgressBarWindow = Nothing
        Try
            ' Runs in stages: choose the data source, confirm, optionally empty the destination's
            ' attributes, map groups, import group names, then import cuts. Finally clears the
            ' flag after any of them.
            Me.ImportActive = True
            If TypeOf Me.SourcePlayoutSystem Is EncoDADPlayoutSystem Then
                encobject = CType(Me.SourcePlayoutSystem,
                                  EncoDADPlayoutSystem)
            Else
                encobject = New EncoDADPlayoutSystem()
                Dim dataSource As SourcePlayoutSystemBase.ImportDataSourceInfoBase = Await encobject.PromptForDataSourceAsync(Me, silentMode)
                If dataSource Is Nothing OrElse
                    Not TypeOf dataSource Is ImportDataSourceInfoEncoDAD Then
                    Exit Function
                End If
                Me.SourcePlayoutDataSource = dataSource
            End If

            platformSystem = encobject
            If Not silentMode Then
                If MessageBox.Show($"Are you sure you want to import all the Enco 'Groups' as Categories and the Enco 'Cuts' as Media Items from '{Me.SourcePlayoutDataSource.Caption}'",
                                   GetApplicationTitle(),
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question,
                                   MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Function
                End If
            End If

            ' The clean-up offer appears only when the destination holds no media items; AndAlso
            ' skips the question otherwise. Its default button is Yes.
            If (Await Me.MyriadDatabase.Media.ReadNumberOfMediaItemsAsync()).Result = 0 AndAlso
                MessageBox.Show("The Myriad v6 Database doesn't yet contain any Media Items, " &
                                    "so would you like all existing Song/Link/Advert/News Categories/Types/Genders to be removed before " &
                                    "continuing with the import of Categories from Enco DAD?",
                                    GetApplicationTitle,
                                    MessageBoxButton.YesNo,
                                    MessageBoxImage.Question,
                                    MessageBoxResult.Yes) =
                                MessageBoxResult.Yes Then
                MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                              "EncoDADImport",
                                              "Removing all existing Media Categories before import as database is empty")

                ' Reads every attribute type for all item types with station id 0; a Nothing
                ' result is treated as a read error and stops the import.
                Dim attributes As List(Of StationAttribute) =
                    Me.MyriadDatabase.ReadStationAttributes(0,
                                                            MediaItemTypes.All,
                                                            AttributeTypeInfo.AttributesTypeEnum.All,
                                                            False)
                If attributes Is Nothing Then
                    MessageBox.Show("There was an error reading the existing Song and Link Categories. The import cannot continue.",
                                    GetApplicationTitle,
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Exclamation)
                    Exit Function
                End If
                ' Only Category, Type and Gender attributes are deleted; other types are kept. The
                ' first failed delete stops the import, and deletions made before it stay in
                ' place.
                For Each a In attributes
                    Select Case a.AttributeType
                        Case AttributeTypeInfo.AttributesTypeEnum.Category,
                            AttributeTypeInfo.AttributesTypeEnum.Type,
                            AttributeTypeInfo.AttributesTypeEnum.Gender
                            If Not Await Me.MyriadDatabase.DeleteStationAttributeAsync(a, False) Then
                                MessageBox.Show("There was an error deleting an existing Media Category. The import cannot continue.",
                                                GetApplicationTitle,
                                                MessageBoxButton.OK,
                                                MessageBoxImage.Exclamation)
                                Exit Function
                            End If
                    End Select
                Next a
                ' After deleting, the destination's attribute cache is rebuilt. The source's
                ' cached StationAttributes are cleared and its groups read again before the
                ' mapping window opens.
                Await Me.MyriadDatabase.CacheAllStationAttributesAsync()

                platformSystem.Database.StationAttributes = Nothing
                platformSystem.Database.ReadGroups()

            End If
            ' The group mapping dialog is modal and owned by this window; a False result ends the
            ' import, and Finally still clears ImportActive.
            Dim groupMappingResult As Boolean? = (New EncoDADGroupMappingWindow(encobject) With {.Owner = Me}).ShowDialog()
            If Not groupMappingResult.Value Then
                BRDebug.ExitMethod2(DebugMode.Information, "User cancelled group mapping")
                Exit Function
            End If

            progressBarWindow = New ProgressBarWindow
            progressBarWindow.Owner = Me
            With progressBarWindow.Progress
                .MultiLineCaption = "Importing from Enco DAD"
                .MultiLine = True
                .ShowCancel = True
                .ShowSuccess = True
            End With

            With CType(Me.SourcePlayoutDataSource, ImportDataSourceInfoEncoDAD)
                .Progress = progressBarWindow.Progress
            End With
            ' As in UpgradePlayoutOneAsync, a False attribute-name result asks whether to carry
            ' on, and only Yes continues to the cuts.
            If Not Await platformSystem.ImportAttributeNamesAsync(Me,
                                                                  Me.SourcePlayoutDataSource) Then
                If MessageBox.Show("Do you want to continue with starting the import of Enco DAD's cuts?",
                                   GetApplicationTitle,
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question,
                                   MessageBoxResult.No) <> MessageBoxResult.Yes Then
                    Exit Function
                End If
            End If

            ' Same range rule as ImportMediaRangeParams, read from the backing fields.
            Dim importParams As New SourcePlayoutSystemBase.ImportMediaParams()
            If Me._ImportEntireAudioWall Then
                importParams.StartMediaID = 1
                importParams.EndMediaID = Me.MyriadDatabase.MaxMediaId
            Else
                importParams.StartMediaID = Me._ImportAudioWallStartCart
                importParams.EndMediaID = Me._ImportAudioWallEndCart
            End If
            Dim importResult As Integer =
                    Await platformSystem.ImportMediaItemsAsync(Me,
                                                               Me.SourcePlayoutDataSource,
                                                               importParams,
                                                               silentMode)
            ' The log line includes the number of cuts returned by the import.
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "EncoDADImport",
                                          $"Finished import of Enco DAD cuts - {importResult} cut(s)")

            If Not silentMode Then
                If importResult = 1 Then
                    ' The result boxes here go through HelperWpf.TopMostMessageBox instead of
                    ' MessageBox.
                    HelperWpf.TopMostMessageBox.Show($"{importResult.ToString} Cut was successfully imported from Enco DAD ",
                                                     GetApplicationTitle(),
                                                     MessageBoxButton.OK,
                                                     MessageBoxImage.Information)
                Else
                    HelperWpf.TopMostMessageBox.Show($"{importResult.ToString} Cuts were successfully imported from Enco DAD ",
                                                     GetApplicationTitle(),
                                                     MessageBoxButton.OK,
                                                     MessageBoxImage.Information)
                End If
            End If

            platformSystem = Nothing
        Catch ex As Exception
            BRDebug.ReportError($"importing data from Enco DAD",
                                ex,
                                False)
        Finally
            If progressBarWindow IsNot Nothing Then
                progressBarWindow.Close()
            End If
            Me.ImportActive = False
        End Try

    End Function

    Friend Async Function UpgradePlayItLiveAsync(ByVal silentMode As Boolean) As Task
        Dim platformSystem As PlayItLivePlayoutSystem
        Dim platformSource As PlayItLivePlayoutSystem
        Dim progressBarWindow As ProgressBarWindow = Nothing
        Try
            ' Same start as the other routines: the flag is set inside the Try, and the source is
            ' reused or prompted for, accepting only the PlayItLive data-source kind.
            Me.ImportActive = True
            If TypeOf Me.SourcePlayoutSystem Is PlayItLivePlayoutSystem Then
                platformSource = CType(Me.SourcePlayoutSystem,
                                       PlayItLivePlayoutSystem)
            Else
                platformSource = New PlayItLivePlayoutSystem()
                Dim dataSource As SourcePlayoutSystemBase.ImportDataSourceInfoBase = Await platformSource.PromptForDataSourceAsync(Me, silentMode)
                If dataSource Is Nothing OrElse
                    Not TypeOf dataSource Is PlayItLivePlayoutSystem.ImportDataSourceInfoPlayItLive Then
                    Exit Function
                End If
                Me.SourcePlayoutDataSource = dataSource
            End If

            platformSystem = platformSource
            If Not silentMode Then
                If MessageBox.Show($"Are you sure you want to import all the Categories and Audio information from '{Me.SourcePlayoutDataSource.Caption}'",
                                   GetApplicationTitle(),
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question,
                                   MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Function
                End If
            End If

            progressBarWindow = New ProgressBarWindow
            progressBarWindow.Owner = Me
            With progressBarWindow.Progress
                .MultiLineCaption = "Importing from PlayIt Live"
                .MultiLine = True
                .ShowSuccess = True
            End With

            With CType(Me.SourcePlayoutDataSource, PlayItLivePlayoutSystem.ImportDataSourceInfoPlayItLive)
                .Progress = progressBarWindow.Progress
            End With
            ' A False attribute-name result asks the user whether to continue; anything but Yes
            ' stops before the media items.
            If Not Await platformSystem.ImportAttributeNamesAsync(Me,
                                                                  Me.SourcePlayoutDataSource) Then
                If MessageBox.Show("Do you want to continue with starting the import of PlayIt Live's audio items?",
                                   GetApplicationTitle,
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question,
                                   MessageBoxResult.No) <> MessageBoxResult.Yes Then
                    Exit Function
                End If
            End If
            Dim importResult As Integer =
                    Await platformSystem.ImportMediaItemsAsync(Me,
                                                               Me.SourcePlayoutDataSource,
                                                               ImportMediaRangeParams(),
                                                               silentMode)
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "PlayItLiveImport",
                                          "Finished import of PlayIt Live audio")
            If Not silentMode Then
                If importResult = 1 Then
                    MessageBox.Show($"{importResult.ToString} audio item was successfully imported from PlayIt Live ",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                Else
                    MessageBox.Show($"{importResult.ToString} audio items were successfully imported from PlayIt Live ",
                                    GetApplicationTitle(),
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                End If
            End If

            platformSystem = Nothing
        Catch ex As Exception
            BRDebug.ReportError($"importing data from PlayIt Live",
                                ex,
                                False)
        Finally
            If progressBarWindow IsNot Nothing Then
                progressBarWindow.Close()
            End If
            Me.ImportActive = False
        End Try

    End Function

    ''' <summary>
    ''' RCS Selector import: its categories and codes become station attributes first, then its
    ''' items' details are merged into the library items holding their external references.
    ''' </summary>
    Friend Async Function UpgradeRCSSelectorAsync(ByVal silentMode As Boolean) As Task
        ' TryCast yields Nothing for any other source type, and the routine then returns before
        ' ImportActive is touched.
        Dim platformSystem = TryCast(Me.SourcePlayoutSystem, RCSSelectorSqlPlayoutSystem)
        Dim progressBarWindow As ProgressBarWindow = Nothing
        If platformSystem Is Nothing Then
            Exit Function
        End If
        Try
            Me.ImportActive = True
            If Not silentMode Then
                If MessageBox.Show($"Are you sure you want to import all the Categories and Audio information from '{Me.SourcePlayoutDataSource.Caption}'",
                                   GetApplicationTitle(),
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question,
                                   MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Function
                End If
            End If

            progressBarWindow = New ProgressBarWindow
            progressBarWindow.Owner = Me
            With progressBarWindow.Progress
                .MultiLineCaption = "Importing from RCS Selector"
                .MultiLine = True
                .ShowSuccess = True
            End With
            ' Progress is attached through the base data-source type, so no source-specific cast
            ' is needed.
            Me.SourcePlayoutDataSource.Progress = progressBarWindow.Progress
            ' A False attribute-name import ends the routine without asking, unlike
            ' UpgradePlayoutOneAsync and UpgradePlayItLiveAsync, which let the user continue.
            If Not Await platformSystem.ImportAttributeNamesAsync(Me,
                                                                  Me.SourcePlayoutDataSource) Then
                Exit Function
            End If
            Dim importResult As Integer =
                    Await platformSystem.ImportMediaItemsAsync(Me,
                                                               Me.SourcePlayoutDataSource,
                                                               ImportMediaRangeParams(),
                                                               silentMode)
            MediaEngCoreShared.AppLog.Add(AppLogItemStruct.SourceTypeEnum.Application,
                                          "RCSSelectorSQLImport",
                                          "Finished import of RCS Selector audio")
            If Not silentMode Then
                ' One 'item(s)' message covers every count, including 0 and 1.
                MessageBox.Show($"{importResult.ToString} audio item(s) were successfully imported from RCS Selector ",
                                GetApplicationTitle(),
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
            End If
        Catch ex As Exception
            BRDebug.ReportError($"importing data from RCS Selector",
                                ex,
                                False)
        Finally
            If progressBarWindow IsNot Nothing Then
                progressBarWindow.Close()
            End If
            Me.ImportActive = False
        End Try
    End Function
End Class
