' Finds layout XML files in a local folder, seeding it from the layouts shipped beside the
' executable and archiving files that fail to load or are older than the minimum version, and
' builds the chosen layout into the main windows. Selecting a layout strips the current one and
' pools its tile views. It then rebuilds each container, reusing a pooled view of the matching
' type, and tears down what is left in the pool. Tile preferences are written for the outgoing
' layout and read for the incoming one, keyed by tile type and position. Login picks the layout to
' show, logout removes every tile, and no layout is selected without a current user.
Imports System.Windows.Threading
Imports System.Reflection
Imports GaldeLio.Common6
Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore6
Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadMediaEngineCore6
Imports Prism.Commands
Imports GaldeLio.MyriadPlayoutCore6
Imports System.Windows
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.SmartInfo
Imports GaldeLio.MyriadPlayoutCore6.UI.Splits
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports FileIO = Microsoft.VisualBasic.FileIO
Imports GaldeLio.MyriadPlayoutCore6.UI.Media
Imports GaldeLio.MyriadPlayoutCore6.PlayoutCoreShared

Namespace Layouts
''' <summary>
''' Owns the layout lists, the active layout and the current user. Every layout change goes through
''' SelectLayout, which relies on the user, on the screen range computed in the constructor and,
''' when called through SelectLayoutByIndex, on the dispatcher passed to the constructor.
''' </summary>
Public Class LayoutManager

    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged without any equality check. The property setters below do that check
    ''' and call this only on a change. SelectLayout also calls it directly to announce a layout
    ''' once its tiles are built.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Set only through its backing field in the constructor. While it is blank, LoadLayouts
    ''' returns without touching either layout list.
    ''' </summary>
    Public ReadOnly Property LocalLayoutsPath As String

    ''' <summary>
    ''' Builds the key under which the user's chosen layout header is stored per machine and app
    ''' component. For a computer named STUDIO1 and component Playout the key is STUDIO1.Playout, so
    ''' one user can keep a different layout on each machine.
    ''' </summary>
    Private Function GetComputerComponentString() As String
        Return My.Computer.Name & "." & _AppComponentName
    End Function

#Region "Current User"
    Private _CurrentUser As MyriadUser

    ''' <summary>
    ''' The setter treats a null current value as a change, so assigning Nothing while already
    ''' Nothing still raises the notification. Because the setter is private, only the login and
    ''' logout methods change the user.
    ''' </summary>
    Public Property CurrentUser As MyriadUser
        Get
            Return _CurrentUser
        End Get
        Private Set(ByVal value As MyriadUser)
            If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                _CurrentUser = value
                NotifyPropertyChanged("CurrentUser")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stores the user, reloads the layout lists, then chooses a layout. It tries the user's saved
    ''' choice for this machine and component, matched on Header, then a layout matching the screen
    ''' aspect ratio with the fallbacks below, then the first local layout. A Nothing user skips the
    ''' choice, and the loop at the end then hands Nothing to every current tile view.
    ''' </summary>
    Public Sub ProcessUserLogin(newUser As MyriadUser)
        CurrentUser = newUser
        If _CurrentUser IsNot Nothing Then
            LoadLayouts()
            Dim findAspectRatio = ScreenAspectRatioEnum.None
            Dim usePreferredLayout As String = ""
            If _CurrentUser.Preferences IsNot Nothing Then
                With _CurrentUser.Preferences.Layout
                    ' A missing key leaves the preferred name empty, which the later > "" test
                    ' treats as no preference.
                    usePreferredLayout = If(Not .SelectedLayoutNames.ContainsKey(GetComputerComponentString()), "", .SelectedLayoutNames(GetComputerComponentString()))
                End With
            End If
            If AllLocalLayoutInfos.Count > 0 Then
                Dim findLayout As LayoutInfo = Nothing

                ' In VB a string compared with > "" is False for both an empty string and Nothing,
                ' so only a real name triggers the header lookup.
                If usePreferredLayout > "" Then
                    findLayout = AllLocalLayoutInfos.FirstOrDefault(Function(l) l.Header.Equals(usePreferredLayout))
                End If
                If findLayout Is Nothing Then
                    ' The ratio is computed from the screen range fixed in the constructor, and
                    ' the search then loosens step by step while nothing has been found.
                    findAspectRatio = GetSystemAspectRatio(FirstScreenNumber, NumberScreens)
                    findLayout = AllLocalLayoutInfos.Where(Function(l) l.SuggestedAspectRatio = findAspectRatio).FirstOrDefault
                    ' The fallbacks treat the ratio as bit flags. Tracing a system ratio of Triple
                    ' Or Touch: the exact value is tried first, then Normal Or Touch (Triple
                    ' cleared, Normal set), then Triple alone. Touch is cleared from the original
                    ' value, not from the previous step's value. After that, layouts marked None
                    ' are tried.
                    If findLayout Is Nothing AndAlso (findAspectRatio And ScreenAspectRatioEnum.Triple) Then
                        findLayout = AllLocalLayoutInfos.Where(Function(l) l.SuggestedAspectRatio = ((findAspectRatio Or ScreenAspectRatioEnum.Normal) And (Not ScreenAspectRatioEnum.Triple))).FirstOrDefault
                    End If
                    If findLayout Is Nothing AndAlso (findAspectRatio And ScreenAspectRatioEnum.Touch) Then
                        findLayout = AllLocalLayoutInfos.Where(Function(l) l.SuggestedAspectRatio = (findAspectRatio And (Not ScreenAspectRatioEnum.Touch))).FirstOrDefault
                    End If
                    If findLayout Is Nothing Then
                        findLayout = AllLocalLayoutInfos.Where(Function(l) l.SuggestedAspectRatio = ScreenAspectRatioEnum.None).FirstOrDefault
                    End If
                End If
                ' Reached only when neither the saved header nor any aspect-ratio step matched.
                If findLayout Is Nothing Then
                    findLayout = AllLocalLayoutInfos.FirstOrDefault
                End If
                If findLayout IsNot Nothing Then
                    ' SelectLayout applies ForceLayoutName, so the layout shown can differ from
                    ' findLayout.
                    SelectLayout(findLayout)
                End If
            End If
        End If
        ' Runs whether or not a user was set, so a Nothing login clears the user on every current
        ' tile view. After a successful selection these are the views SelectLayout has just built.
        If ActiveLayout?.AllTiles IsNot Nothing Then
            ActiveLayout?.AllTiles()?.ForEach(Sub(v)
                                                  If v?.View IsNot Nothing Then
                                                      v.View.CurrentUser = _CurrentUser
                                                  End If
                                              End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Only notifies the views and removes nothing. Tiles without a view are skipped. The actual
    ''' teardown happens in ProcessUserLoggedOut.
    ''' </summary>
    Public Sub ProcessUserLoggingOut(loggingOutUser As MyriadUser)
        If ActiveLayout?.Screens IsNot Nothing Then
            With ActiveLayout
                For Each cScreen As LayoutScreen In .Screens
                    For Each cContainer As Container In cScreen.Containers

                        For Each cTile As Tile In cContainer.Tiles

                            If cTile.View IsNot Nothing Then
                                cTile.View.ProcessUserLoggingOut()
                            End If
                        Next
                    Next
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' The order matters. Views first lose the user, then the tiles are detached from the layout
    ''' and the layout is swapped for an empty one. Only then are the detached views and any
    ''' remaining active tiles torn down, and the user is cleared last.
    ''' </summary>
    Public Sub ProcessUserLoggedOut()
        If ActiveLayout?.AllTiles IsNot Nothing Then
            ActiveLayout.AllTiles.ForEach(Sub(v)
                                              If v.View IsNot Nothing Then
                                                  v.View.CurrentUser = Nothing
                                              End If
                                          End Sub)
        End If
        ' RemoveActiveLayoutTiles returns Nothing when there is no layout or removal throws, hence
        ' the null check before teardown.
        Dim tiles = RemoveActiveLayoutTiles()
        ' An empty Layout object rather than Nothing keeps ActiveLayout non-null, so bindings and
        ' the next SelectLayout see an existing, empty layout.
        ActiveLayout = New Layout()
        If tiles IsNot Nothing Then
            tiles.ForEach(Sub(v) If v IsNot Nothing Then My.Application.TeardownViewTile(v))
        End If
        If My.Application.ActiveTiles IsNot Nothing Then
            ' A copy of ActiveTiles is iterated, so teardown can change the underlying collection
            ' without disturbing the loop.
            My.Application.ActiveTiles.ToList.ForEach(Sub(v) If v IsNot Nothing Then My.Application.TeardownViewTile(v))
        End If

        CurrentUser = Nothing
    End Sub

    ''' <summary>
    ''' Builds the dictionary written to the preferences file. Each key is the tile's type name plus
    ''' its position among tiles of the same type in the list; two MediaGridView tiles give
    ''' MediaGridView.0 and MediaGridView.1. AddTileToContainer rebuilds the same keys, so
    ''' preferences follow the order of tiles within each type, not their screen or container.
    ''' </summary>
    Friend Function GetAllCurrentTilePreferences(activeTiles As List(Of IViewTile)) As TilePreferencesDictionary
        Dim result As New TilePreferencesDictionary
        For Each prefTile As IViewTile In activeTiles
            If TypeOf (prefTile) Is IViewTilePreferences Then
                ' find index of this tile type in active tiles
                Dim tileType As Type = prefTile.GetType
                ' The filtered list holds only tiles of this type, so IndexOf yields the position
                ' within the type rather than within all tiles.
                Dim tileIndex As Integer = activeTiles.Where(Function(p) p.GetType = tileType).Select(Function(p) p).ToList.IndexOf(prefTile)
                result.Add(TypeName(prefTile) & "." & tileIndex.ToInvariantString, CType(prefTile, IViewTilePreferences).TilePreferences)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when either name is blank, and SelectLayout then falls back to an empty
    ''' dictionary. For a layout titled Studio the file read is TilePreferences6.Studio.xml in the
    ''' base directory. If it is missing, TilePreferences.Studio.xml is first handed to the
    ''' converter with the new name as target, so the read can find a converted copy.
    ''' </summary>
    Friend Function ReadUserTilePreferencesForLayout(prefsBaseDirectory As String, layoutFileTitle As String) As TilePreferencesDictionary
        BRDebug.EnterMethod()
        If String.IsNullOrWhiteSpace(prefsBaseDirectory) Then
            BRDebug.ExitMethod("No Base Directory")
            Return Nothing
        End If
        If String.IsNullOrWhiteSpace(layoutFileTitle) Then
            BRDebug.ExitMethod("No layout Name")
            Return Nothing
        End If
        Dim fileNameV6 = IO.Path.Combine(prefsBaseDirectory, $"TilePreferences6.{layoutFileTitle}.xml")
        BRDebug.Append($"fileNamev6: '{fileNameV6}'")

        If Not CheckFileExists(fileNameV6) Then
            Dim fileNameV5 = IO.Path.Combine(prefsBaseDirectory, $"TilePreferences.{layoutFileTitle}.xml")
            BRDebug.Append($"fileNamev5: '{fileNameV5}'")
            MyriadDatabaseCore6.DbCoreMethods.ConvertV5FileToV6(fileNameV5, fileNameV6)
        End If
        Dim res As TilePreferencesDictionary = DesktopAppShared.ReadUserTilePreferences(fileNameV6)
        BRDebug.ExitMethod()
        Return res
    End Function

    ''' <summary>
    ''' Saves preferences for whatever layout is active, taking the file title from that layout's
    ''' file name and passing False for silent mode. SelectLayout calls it before detaching the old
    ''' tiles, because the values are read from the live views in ActiveTiles.
    ''' </summary>
    Public Sub WriteUserTilePreferences()
        If ActiveLayout IsNot Nothing AndAlso CurrentUser IsNot Nothing Then
            Dim cTiles As TilePreferencesDictionary = GetAllCurrentTilePreferences(My.Application.ActiveTiles)
            With _CurrentUser.Preferences
                WriteUserTilePreferencesForLayout(.BaseDirectory, IO.Path.GetFileNameWithoutExtension(_ActiveLayout.Filename), cTiles, False)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Returns False without writing when the directory or title is blank or there are no
    ''' preferences; otherwise it returns the shared writer's result. The file name built here
    ''' equals the v6 name that ReadUserTilePreferencesForLayout reads, so a write followed by a
    ''' read meets the same file.
    ''' </summary>
    Friend Function WriteUserTilePreferencesForLayout(prefsBaseDirectory As String, layoutFileTitle As String, tilePreferences As TilePreferencesDictionary, silentMode As Boolean) As Boolean
        BRDebug.EnterMethod()
        If String.IsNullOrWhiteSpace(prefsBaseDirectory) Then
            BRDebug.ExitMethod("No Base Directory")
            Return False
        End If
        If String.IsNullOrWhiteSpace(layoutFileTitle) Then
            BRDebug.ExitMethod("No layout Name")
            Return False
        End If
        If tilePreferences Is Nothing Then
            BRDebug.ExitMethod("No Preferences")
            Return False
        End If
        Dim fileName As String = IO.Path.Combine(prefsBaseDirectory, $"TilePreferences6.{layoutFileTitle}") & ".xml"
        Dim res = DesktopAppShared.WriteUserTilePreferences(fileName, tilePreferences, silentMode)
        BRDebug.ExitMethod("result:" & res.ToString)
        Return res
    End Function
#End Region

    Private _MyriadDatabaseBasic As MyriadDatabaseBase
    Public Property MyriadDatabaseBasic As MyriadDatabaseBase
        Get
            Return _MyriadDatabaseBasic
        End Get
        Set(value As MyriadDatabaseBase)
            ' As with the other properties, a null current value always counts as a change.
            If _MyriadDatabaseBasic Is Nothing OrElse Not _MyriadDatabaseBasic.Equals(value) Then
                _MyriadDatabaseBasic = value
                NotifyPropertyChanged("MyriadDatabaseBasic")
            End If
        End Set
    End Property

#Region "Read Layout Methods"

    ''' <summary>
    ''' Layouts whose Version is below this are rejected by ReadAllLayouts, and rejected local files
    ''' are moved to the archive. A version of 4.9 is rejected and 5.0 is accepted.
    ''' </summary>
    Friend Const LAYOUT_MIN_VALID_VERSION As Single = 5.0F

    ''' <summary>
    ''' Both collections are read-only and are cleared and refilled in place by LoadLayouts, so
    ''' anything bound to them keeps the same instance. The local infos are the ones used for
    ''' selection. The app infos are the shipped layouts, offered for installation and used to seed
    ''' an empty local folder.
    ''' </summary>
    Public ReadOnly Property AllLocalLayoutInfos As New ObservableCollection(Of LayoutInfo)
    Public ReadOnly Property AllAppLayoutInfos As New ObservableCollection(Of LayoutInfo)

    Private _ForceLayoutName As String
    ''' <summary>
    ''' When non-empty, SelectLayoutByIndex refuses to act. SelectLayout replaces whatever layout is
    ''' requested with the local layout whose file name without extension equals this value, and
    ''' that choice is not saved to the user's preferences.
    ''' </summary>
    Public Property ForceLayoutName As String
        Get
            Return _ForceLayoutName
        End Get
        Set(value As String)
            If _ForceLayoutName Is Nothing OrElse Not _ForceLayoutName.Equals(value) Then
                _ForceLayoutName = value
                NotifyPropertyChanged("ForceLayoutName")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Exposes LoadLayouts to bound UI. The command is created once, together with the instance.
    ''' </summary>
    Public ReadOnly Property LoadLayoutsCommand As New DelegateCommand(AddressOf LoadLayouts)
    ''' <summary>
    ''' Rebuilds both lists from disk and does nothing when no local path was given. If the local
    ''' folder or its archive sibling cannot be created, it returns early with the lists already
    ''' cleared, so callers can see empty lists after such a failure.
    ''' </summary>
    Friend Sub LoadLayouts()
        If Not String.IsNullOrWhiteSpace(_LocalLayoutsPath) Then
            Using New WaitCursor
                BRDebug.EnterMethod()
                AllLocalLayoutInfos.Clear()
                AllAppLayoutInfos.Clear()

                Dim report As String = $"LocalLayoutsPath: '{_LocalLayoutsPath}'"
                BRDebug.Append(report)
                If Not Common6.SharedMethods.CreateDirectory(_LocalLayoutsPath, False) Then
                    BRDebug.ExitMethod("Failed to localLayoutsPath create directory")
                    Return
                End If

                ' The archive folder is a sibling formed by appending to the path, so
                ' C:\Data\Layouts becomes C:\Data\Layouts.Archive.
                Dim localLayoutsArchivePath As String = _LocalLayoutsPath & ".Archive"
                report = $"LocalLayoutsArchivePath: '{localLayoutsArchivePath}'"
                BRDebug.Append(report)
                If Not Common6.SharedMethods.CreateDirectory(localLayoutsArchivePath, False) Then
                    BRDebug.ExitMethod("Failed to create localLayoutsArchivePath directory")
                    Return
                End If
                ' Shipped layouts are read from a Layouts folder next to the executing assembly.
                ' They are only listed; shipped files that fail to load are never moved.
                Dim appLayoutsPath As String = IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & "\Layouts"

                Dim tmpLayouts = ReadAllLayouts(appLayoutsPath)?.Layouts
                If tmpLayouts IsNot Nothing AndAlso tmpLayouts.Count > 0 Then
                    AllAppLayoutInfos.AddRange(tmpLayouts)
                End If
                'Copy xsd file(s) if any have been updated
                For Each cFile In If(tmpLayouts Is Nothing, New String() {}, IO.Directory.GetFiles(appLayoutsPath, "*.xsd"))
                    ' A schema file is copied when the local copy is missing or older than the
                    ' shipped one. The If above yields no files when the shipped folder could not
                    ' be read, which avoids a second failing directory listing. Copy errors are
                    ' ignored so that one locked file does not stop layout loading.
                    Try
                        Dim appFileInfo As New IO.FileInfo(cFile)
                        Dim localFilePath As String = IO.Path.Combine(_LocalLayoutsPath, appFileInfo.Name)
                        Dim localFileInfo As New IO.FileInfo(localFilePath)
                        If localFileInfo.Exists Then
                            If appFileInfo.LastWriteTime > localFileInfo.LastWriteTime Then
                                appFileInfo.CopyTo(localFilePath, True)
                            End If
                        Else
                            appFileInfo.CopyTo(localFilePath, True)
                        End If
                    Catch ex As Exception
                    End Try
                Next

                ' Repeats until at least one local layout loads. When the folder has no usable
                ' layout, the app layouts are copied in once and the next pass reads them.
                Dim appLayoutsCopied As Boolean = False
                Do While AllLocalLayoutInfos.Count <= 0
                    Dim foundLayouts = ReadAllLayouts(_LocalLayoutsPath)
                    If foundLayouts IsNot Nothing Then
                        If foundLayouts.RejectedFiles.Count > 0 Then
                            ' The timestamped subfolder is created lazily on the first rejected
                            ' file, so each pass that has rejections gets one folder, named from
                            ' the current time in yyyy-MM-dd HH-mm-ss format.
                            Dim currentLocalLayoutsArchivePath As String = ""
                            For Each cRejectedFile As String In foundLayouts.RejectedFiles
                                If String.IsNullOrWhiteSpace(currentLocalLayoutsArchivePath) Then
                                    currentLocalLayoutsArchivePath = localLayoutsArchivePath & "\" & Date.Now.ToString("yyyy-MM-dd HH-mm-ss")
                                    If Not Common6.SharedMethods.CreateDirectory(currentLocalLayoutsArchivePath, False) Then
                                        BRDebug.ExitMethod("Failed to create currentLocalLayoutsArchivePath directory")
                                        Return
                                    End If
                                End If
                                Dim newArchiveName As String = currentLocalLayoutsArchivePath & "\" & IO.Path.GetFileName(cRejectedFile)
                                Try
                                    ' RejectedFiles holds bare file names, so the source path is
                                    ' rebuilt from the local folder. A failed move is ignored, and
                                    ' the file stays behind to be rejected again on the next pass
                                    ' or the next load.
                                    IO.File.Move(_LocalLayoutsPath & "\" & cRejectedFile, newArchiveName)
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                        ' With nothing usable, the user is told about any rejected files and the
                        ' shipped layouts are copied in once. The appLayoutsCopied flag and the
                        ' empty-app-list test end the loop when there is nothing more to try, so
                        ' it cannot spin forever on an empty folder.
                        If foundLayouts.Layouts.Count = 0 Then
                            If foundLayouts.RejectedFiles.Count > 0 Then
                                MessageBox.Show(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.FollowingLayoutsWereNotCompatibleWithThisVersionMyriadHaveBeenMovedToText, localLayoutsArchivePath, vbLf, String.Join(vbCrLf, foundLayouts.RejectedFiles.ToArray), MyriadDatabaseCore6.My.Resources.DatabaseResources.DefaultMyriadLayoutsWillNowBeReInstalledText), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                            End If
                            'If there are no local layout files then copy any from the app path
                            If appLayoutsCopied OrElse AllAppLayoutInfos.Count = 0 Then
                                Exit Do
                            End If
                            appLayoutsCopied = True
                            report = $"No local files found, copying any found in app.path '{appLayoutsPath}'"
                            BRDebug.Append(report)
                            For Each cLayoutInfo As LayoutInfo In AllAppLayoutInfos
                                Try
                                    ' File.Copy is called without overwrite, so a same-named file
                                    ' still in the folder stays as it is and the error is ignored.
                                    IO.File.Copy(cLayoutInfo.Filename, _LocalLayoutsPath & "\" & IO.Path.GetFileName(cLayoutInfo.Filename))
                                Catch ex As Exception
                                End Try
                            Next
                        Else
                            ' Some layouts loaded: rejected files are reported without the
                            ' reinstall note, and adding the loaded infos makes the loop condition
                            ' False.
                            If foundLayouts.RejectedFiles.Count > 0 Then
                                MessageBox.Show(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.FollowingLayoutsNotCompatibleWithThisVersionMyriadHaveBeenMovedToNoDefaultText, localLayoutsArchivePath, vbLf, String.Join(vbCrLf, foundLayouts.RejectedFiles.ToArray)), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                            End If
                            AllLocalLayoutInfos.AddRange(foundLayouts.Layouts)
                        End If
                    Else
                        ' ReadAllLayouts has already reported the error, and leaving here stops
                        ' the loop from re-reading a folder that could not be listed.
                        Exit Do
                    End If
                Loop
                BRDebug.ExitMethod("Success")
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Tries to load every .xml file in the folder and sorts each one into loaded infos or rejected
    ''' file names. A file is rejected when LoadFromFile returns False or its version is under the
    ''' minimum. Any exception, such as a missing folder, is reported and yields Nothing rather than
    ''' a partial result.
    ''' </summary>
    Private Function ReadAllLayouts(layoutsPath As String) As ReadAllLayoutsResults
        Dim result As New ReadAllLayoutsResults

        Try
            Dim tmpFiles As String() = System.IO.Directory.GetFiles(layoutsPath, "*.xml").ToList.ToArray
            For Each cFile In tmpFiles
                Dim rejectLayout As Boolean = False
                Dim testLayout As New Layout
                If testLayout.LoadFromFile(cFile, True, True) Then
                    If testLayout.Version >= LAYOUT_MIN_VALID_VERSION Then
                        Dim newInfo As New LayoutInfo
                        newInfo.Header = testLayout.Header
                        newInfo.Filename = cFile
                        ' Every info gets the Local type, including those read from the shipped
                        ' folder.
                        newInfo.LayoutType = LayoutInfo.LayoutTypeEnum.Local
                        newInfo.SuggestedAspectRatio = testLayout.SuggestedAspectRatio
                        result.Layouts.Add(newInfo)
                    Else
                        rejectLayout = True
                    End If
                Else
                    rejectLayout = True
                End If
                If rejectLayout Then
                    result.RejectedFiles.Add(IO.Path.GetFileName(cFile))
                End If
            Next
            Return result
        Catch ex As Exception
            BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.ReadingLayoutFilesFrom0CheckFolderExistsThatHaveYouHaveEnoughFreeDiskSpaceText, layoutsPath), ex, False)
            Return Nothing
        End Try

    End Function


#End Region

#Region "Install App Layouts"

    Public Property InstallAppLayoutCommand As New DelegateCommand(Of LayoutInfo)(AddressOf InstallAppLayout)
    ''' <summary>
    ''' Copies a shipped layout into the local folder, asking first when a file with that name
    ''' exists; No is the default answer. It then reloads the lists and selects the copy by its new
    ''' full path. File.Copy does not overwrite, so if the delete fails, the copy that follows
    ''' throws and that error is reported too.
    ''' </summary>
    Private Sub InstallAppLayout(info As LayoutInfo)
        If info Is Nothing Then
            Exit Sub
        End If
        With info
            Dim copyFilenamePath As String = _LocalLayoutsPath & "\" & IO.Path.GetFileName(.Filename)
            If IO.File.Exists(copyFilenamePath) Then
                If MessageBox.Show(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.ThereAlreadyLayoutWithFilename0AreYouSureYouWantToOverwriteItQuestionText, IO.Path.GetFileName(.Filename)), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                    Exit Sub
                End If
                Try
                    IO.File.Delete(copyFilenamePath)
                Catch ex As Exception
                    BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.DeletingExistingLayoutFile0Text, copyFilenamePath), ex, False)
                End Try
            End If
            Try
                IO.File.Copy(.Filename, copyFilenamePath)
                LoadLayouts()
                ' FirstOrDefault gives Nothing if the copy was rejected on reload, and
                ' SelectLayout then just exits.
                SelectLayout(AllLocalLayoutInfos.FirstOrDefault(Function(l) l.Filename = copyFilenamePath))
            Catch ex As Exception
                BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.CopyingLayoutFile0To1Text, .Filename, copyFilenamePath), ex, False)
            End Try
        End With
    End Sub

#End Region

#Region "Create/Change Layout"

    ''' <summary>
    ''' Receives the SelectLayout timing and tile counts as a tracked event.
    ''' </summary>
    Private ReadOnly _ObjectWatcher As New ObjectWatcher(Me)

    Private _ActiveLayoutInfo As LayoutInfo
    ''' <summary>
    ''' Set by SelectLayout after any forced-name redirection, so it names the file that
    ''' SelectLayout goes on to load rather than the one requested.
    ''' </summary>
    Public Property ActiveLayoutInfo As LayoutInfo
        Get
            Return _ActiveLayoutInfo
        End Get
        Set(value As LayoutInfo)
            If _ActiveLayoutInfo Is Nothing OrElse Not _ActiveLayoutInfo.Equals(value) Then
                _ActiveLayoutInfo = value
                NotifyPropertyChanged("ActiveLayoutInfo")
            End If
        End Set
    End Property

    Private _ActiveLayout As Layout
    ''' <summary>
    ''' Assigned in SelectLayout before any tiles exist, so this setter's notification arrives with
    ''' an empty layout. SelectLayout raises a second notification once the tiles are in place.
    ''' </summary>
    Public Property ActiveLayout As Layout
        Get
            Return _ActiveLayout
        End Get
        Set(value As Layout)
            If _ActiveLayout Is Nothing OrElse Not _ActiveLayout.Equals(value) Then
                _ActiveLayout = value
                NotifyPropertyChanged("ActiveLayout")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checks the index and the forced-name state synchronously, then queues the selection on the
    ''' dispatcher and returns True at once. True therefore means queued, not loaded. The item at
    ''' that index is fetched only when the queued call runs.
    ''' </summary>
    Public Function SelectLayoutByIndex(index As Integer) As Boolean

        If index < 0 Or index >= AllLocalLayoutInfos.Count Then
            Return False
        End If
        If _ForceLayoutName > "" Then
            Return False
        End If
        'Threading: Finally Load the new Layout
        _Dispatcher.BeginInvoke(Function()
                                    SelectLayout(AllLocalLayoutInfos(index))
                                    Return True
                                End Function)
        Return True
    End Function

    Public Property SelectLayoutCommand As New DelegateCommand(Of LayoutInfo)(AddressOf SelectLayout)
    ''' <summary>
    ''' Switches the visible layout and needs a current user and a non-null info. The old views are
    ''' told the user is leaving and their preferences are saved while still live. The old tiles are
    ''' then detached into a reuse pool and the new file is loaded and made active. Each screen's
    ''' grid is rebuilt, tiles are added from the pool or created, leftovers are torn down, and the
    ''' choice is saved and reported.
    ''' </summary>
    Friend Sub SelectLayout(info As LayoutInfo)
        BRDebug.EnterMethod()
        Dim sWatch As Stopwatch = Stopwatch.StartNew()

        If CurrentUser Is Nothing Then
            BRDebug.ExitMethod("No current user object")
            Exit Sub
        End If
        If info Is Nothing Then
            BRDebug.ExitMethod("No layoutInfo object")
            Exit Sub
        End If
        ' Setup Metrics statistics for function
        Dim fields As New Dictionary(Of String, String)
        ' Metric values are collected as strings in this dictionary and sent with the timing at
        ' the end.
        fields("layoutType") = info.LayoutType.ToString
        fields("appLayoutInfosCount") = AllAppLayoutInfos.Count
        fields("localLayoutInfosCount") = AllLocalLayoutInfos.Count

        Dim report As String = $"Layoutinfo: '{info.ToString}'"
        BRDebug.Append(report)
        If _ForceLayoutName > "" Then
            report = $"Forcing layout  '{_ForceLayoutName}'"
            BRDebug.Append(report)
            ' The forced name is compared with the file name without extension, not with the
            ' Header, and case-sensitively. If nothing matches, the method exits before changing
            ' anything.
            info = AllLocalLayoutInfos.FirstOrDefault(Function(l) IO.Path.GetFileNameWithoutExtension(l.Filename).Equals(_ForceLayoutName))
            If info Is Nothing Then
                report = $"Failed to find forced layout {_ForceLayoutName} to override with"
                BRDebug.ExitMethod(report)
                Exit Sub
            End If
        End If
        ActiveLayoutInfo = info
        ' The counters are reset here and bumped by AddTileToContainer, so they describe only this
        ' selection.
        _NumberNewTiles = 0
        _NumberReUsedTiles = 0

        'Threading: Setup Busy Cursor for App 
        Using New WaitCursor
            Dim previousTiles As New List(Of IViewTile)
            Dim totalNumberTiles As Integer = 0
            Dim unusedTilesCount As Integer = 0
            ' With no previous layout the pool stays empty and every tile is created new.
            If _ActiveLayout IsNot Nothing Then

                'Tell existing tile views that we are about to change Layout
                For Each cTile As IViewTile In My.Application.ActiveTiles
                    cTile.ProcessUserLoggingOut()
                Next
                'Write user preferences to file
                WriteUserTilePreferences()

                'Tell existing tile views that we are leaving the screens
                previousTiles = RemoveActiveLayoutTiles()
            End If

            'Load the new Layout
            report = "Loading new layout"
            BRDebug.Append(report)
            Dim xLayout As New Layout
            ' Unlike the scan in ReadAllLayouts, which passes True for both flags, this load
            ' passes False for both.
            xLayout.LoadFromFile(info.Filename, False, False)
            ActiveLayout = xLayout

            Dim newTilePreferences As TilePreferencesDictionary = Nothing
            ' Preferences are read only when the user has a base directory. Otherwise, or when the
            ' read gives Nothing, an empty dictionary is used, so every tile falls back to
            ' ResetPreferences.
            If _CurrentUser IsNot Nothing AndAlso _CurrentUser.Preferences.BaseDirectory > "" Then
                With _CurrentUser.Preferences
                    newTilePreferences = ReadUserTilePreferencesForLayout(.BaseDirectory, IO.Path.GetFileNameWithoutExtension(info.Filename))
                End With
            End If
            If newTilePreferences Is Nothing Then
                newTilePreferences = New TilePreferencesDictionary
            End If
            'Go thru screens creating panel for each
            For xScreenCount As Integer = 0 To My.Application.AllMainWindows.Count - 1
                report = $"Setting up screen {xScreenCount}"
                BRDebug.Append(report)
                If xScreenCount < xLayout.Screens.Count Then
                    Dim cWindow As Windows.Controls.Panel = My.Application.AllMainWindows(xScreenCount).ContainingPanel
                    Dim cScreen As LayoutScreen = xLayout.Screens(xScreenCount)
                    cScreen.View = cWindow
                    ' Only Grid panels get their definitions reset, the background binding and the
                    ' sizing. Other panels still receive containers, but they ignore the grid
                    ' cells set on them.
                    If TypeOf (cWindow) Is Windows.Controls.Grid Then
                        Dim cGrid As Windows.Controls.Grid = CType(cWindow, Windows.Controls.Grid)
                        ' The definitions are cleared first, so SetupScreenGridSize only ever adds
                        ' definitions on this path.
                        cGrid.RowDefinitions.Clear()
                        cGrid.ColumnDefinitions.Clear()
                        ' Setup binding to the Background Colour property in the Layout
                        Dim backColorBinding = New Binding()
                        ' Binding to the layout object means later changes to its BackgroundColor
                        ' repaint the grid without a rebuild.
                        backColorBinding.Source = xLayout
                        backColorBinding.Path = New PropertyPath("BackgroundColor")
                        backColorBinding.Converter = New Telerik.Windows.Controls.ColorToBrushConverter()
                        backColorBinding.Mode = BindingMode.OneWay
                        backColorBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                        BindingOperations.SetBinding(cGrid, Windows.Controls.Panel.BackgroundProperty, backColorBinding)

                        SetupScreenGridSize(cGrid, cScreen)
                    End If
                    For Each cContainer As Container In cScreen.Containers
                        ' AddContainerToScreen needs cScreen.View, assigned above, and reads
                        ' ActiveLayout.Margin. That is why ActiveLayout is set before this loop
                        ' runs.
                        Dim tileHolder As FrameworkElement = AddContainerToScreen(cContainer, cScreen)
                        If tileHolder IsNot Nothing Then
                            ' This binding replaces the one-off margin copied in
                            ' AddContainerToScreen, keeping container margins in step with later
                            ' changes to the layout.
                            Dim marginBinding = New Binding()
                            marginBinding.Source = xLayout
                            marginBinding.Path = New PropertyPath("Margin")
                            marginBinding.Mode = BindingMode.OneWay
                            marginBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                            BindingOperations.SetBinding(tileHolder, Windows.FrameworkElement.MarginProperty, marginBinding)

                            Dim layoutPath As String = IO.Path.GetDirectoryName(info.Filename)
                            For Each cTile As Tile In cContainer.Tiles
                                'Add tile to container
                                totalNumberTiles += 1
                                AddTileToContainer(cTile, cContainer, layoutPath, newTilePreferences, previousTiles)
                                ' A non-tab container shows one view, so only its first tile is
                                ' added; a tab container gets a tab for every tile.
                                ' totalNumberTiles therefore counts only the tiles actually added.
                                If cContainer.Type <> Container.ContainerTypeEnum.tab Then
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            'Remove Views from tiles no longer displayed
            If previousTiles IsNot Nothing Then
                ' Views still in the pool had no matching tile in the new layout. Their count is
                ' reported as discarded before they are torn down.
                unusedTilesCount = previousTiles.Count
                report = "Cleaning up any leftover tile content"
                BRDebug.Append(report)
                For Each cPrevTile As IViewTile In previousTiles
                    My.Application.TeardownViewTile(cPrevTile)
                Next
                previousTiles.Clear()

            End If

            ' The header, not the file name, is saved, matching how ProcessUserLogin looks the
            ' choice up. A forced layout is not saved, so it does not replace the user's own
            ' choice.
            If _CurrentUser IsNot Nothing And String.IsNullOrWhiteSpace(_ForceLayoutName) Then
                _CurrentUser.Preferences.Layout.SelectedLayoutNames(GetComputerComponentString()) = info.Header
            End If
            ' Incremented with Interlocked so the 64-bit field changes atomically even if read
            ' from another thread.
            System.Threading.Interlocked.Increment(LayoutChangeCount)
            ' A second notification for the same layout, now with its tiles built, for listeners
            ' that need the finished views.
            NotifyPropertyChanged("ActiveLayout")

            sWatch.Stop()
            fields("numberNewTiles") = _NumberNewTiles
            fields("numberReUsedTiles") = _NumberReUsedTiles
            fields("numberTilesDiscarded") = unusedTilesCount
            fields("totalNumberTiles") = totalNumberTiles
            fields("timeTaken") = sWatch.ElapsedMilliseconds
            _ObjectWatcher.TrackEvent("SelectLayout", fields, Nothing)
            _ActiveLayout.SendMetricsStatistics("ActiveLayout", Nothing)

            'Threading : This should also be ok because the ActiveTiles collection is thread safe            
            My.Application.SendTilePreferenceMetrics()
        End Using

        report = "Success"
        BRDebug.ExitMethod(report)

    End Sub

#End Region

#Region "Layout and Container Methods"

    ''' <summary>
    ''' Creates the holder for a container: a Telerik tab control, styled by resource key, for tab
    ''' containers and a plain ContentControl otherwise. The holder is added to the screen's panel
    ''' and given its grid cell. Both screen.View and ActiveLayout must already be set.
    ''' </summary>
    Friend Function AddContainerToScreen(container As Container, screen As LayoutScreen) As FrameworkElement
        Dim tileHolder As FrameworkElement = Nothing
        Select Case container.Type
            Case Container.ContainerTypeEnum.tab
                tileHolder = New RadTabControl
                tileHolder.SetResourceReference(Windows.FrameworkElement.StyleProperty, "MainWindowRadTabControlStyle")
            Case Else
                tileHolder = New ContentControl
        End Select
        tileHolder.Margin = _ActiveLayout.Margin

        container.View = tileHolder

        screen.View.Children.Add(container.View)

        'Add container position to grid
        SetContainerPosition(container)
        Return tileHolder
    End Function

    ''' <summary>
    ''' Any exception from the CInt conversions or the Grid setters is reported without rethrowing,
    ''' and the setters after the failing one are not applied.
    ''' </summary>
    Friend Sub SetContainerPosition(container As Container)
        Try
            Controls.Grid.SetRow(container.View, CInt(container.Position.Row))
            Controls.Grid.SetRowSpan(container.View, CInt(container.Position.RowSpan))
            Controls.Grid.SetColumn(container.View, CInt(container.Position.Column))
            Controls.Grid.SetColumnSpan(container.View, CInt(container.Position.ColumnSpan))
        Catch ex As Exception
            BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.LoadingPositionInformationFor0Text, container.View.ToString), ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the grid exactly TotalRows rows and TotalColumns columns, adding definitions until the
    ''' count is reached and then removing any excess from the end. With 6 rows and TotalRows 4, two
    ''' are removed starting at index 4. With 2 rows and TotalRows 4, two are added.
    ''' </summary>
    Friend Sub SetupScreenGridSize(cGrid As Controls.Grid, screen As LayoutScreen)
        If cGrid IsNot Nothing AndAlso screen IsNot Nothing Then
            Do Until cGrid.RowDefinitions.Count >= screen.TotalRows
                cGrid.RowDefinitions.Add(New Controls.RowDefinition())
            Loop
            If cGrid.RowDefinitions.Count > screen.TotalRows Then
                cGrid.RowDefinitions.RemoveRange(screen.TotalRows, cGrid.RowDefinitions.Count - screen.TotalRows)
            End If
            Do Until cGrid.ColumnDefinitions.Count >= screen.TotalColumns
                cGrid.ColumnDefinitions.Add(New Controls.ColumnDefinition())
            Loop
            If cGrid.ColumnDefinitions.Count > screen.TotalColumns Then
                cGrid.ColumnDefinitions.RemoveRange(screen.TotalColumns, cGrid.ColumnDefinitions.Count - screen.TotalColumns)
            End If
        End If
    End Sub

#End Region

#Region "Layout Tile Methods"

    ''' <summary>
    ''' Incremented once by each SelectLayout call that gets past its checks and builds a layout.
    ''' </summary>
    Friend LayoutChangeCount As Long

    ''' <summary>
    ''' Per-selection counts of views created versus views taken from the reuse pool, reset at the
    ''' start of SelectLayout and sent as metrics.
    ''' </summary>
    Private _NumberNewTiles As Integer
    Private _NumberReUsedTiles As Integer

    ''' <summary>
    ''' Finds or creates the view for one tile, configures it, wraps it in a tab item or the
    ''' container's ContentControl, and adds it to the container. A pooled view is removed from the
    ''' pool once taken, so two tiles of one type reuse two different old views, and the tile is
    ''' created new when the pool has no more of that type.
    ''' </summary>
    Friend Sub AddTileToContainer(tile As Tile, container As Container, layoutPath As String, newTilePreferences As TilePreferencesDictionary, previousTiles As List(Of IViewTile))
        ' A Nothing pool is replaced by an empty one, so every tile is then created new.
        If previousTiles Is Nothing Then
            previousTiles = New List(Of IViewTile)
        End If

        Dim newView As IViewTile = Nothing
        Dim showSystemInfo As Boolean = True
        Dim newTile As Boolean = False

        ' The default station is the first entry in ActiveStations, or -1 when there is none; a
        ' view locked to a station overrides it further down.
        Dim tileStationId As Integer = -1
        If My.Application.ActiveStations.Values.FirstOrDefault IsNot Nothing Then
            tileStationId = My.Application.ActiveStations.Values.FirstOrDefault.StationInfo.StationId
        End If

        Dim MyriadInvalidTile As String = Nothing
        Dim report As String = $"Adding Tile '{tile.Type}'"
        BRDebug.Append(report)
        ' Each case takes the first pooled view of the named type or creates one. showSystemInfo
        ' chooses between the focusable and non-focusable tile styles and stays True in cases that
        ' do not set it.
        Select Case tile.Type
            Case "MediaGridView"
                newView = previousTiles.Where(Function(p) TypeOf (p) Is MediaGridView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New MediaGridView
                    newTile = True
                End If
            Case "MediaBrowserView"
                newView = previousTiles.Where(Function(p) TypeOf (p) Is MediaBrowserView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New MediaBrowserView
                    newTile = True
                End If
            Case "MediaLibraryView"
                newView = previousTiles.Where(Function(p) TypeOf (p) Is MediaLibraryView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New MediaLibraryView
                    newTile = True
                End If
            Case "ClockView"
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is ClockView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New ClockView
                    newTile = True
                End If
            Case "MediaDeckView"
                showSystemInfo = True
                newView = previousTiles.Where(Function(p) TypeOf (p) Is MediaDeckView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New MediaDeckView
                    newTile = True
                End If
            Case "SmartDisplayView"
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is SmartDisplayView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New SmartDisplayView
                    newTile = True
                End If
            Case "SimpleMixerView"
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is SimpleMixerView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New SimpleMixerView
                    newTile = True
                End If
            Case "NowPlayingView"
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is NowPlayingView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New NowPlayingView
                    newTile = True
                End If
            Case "FavouritesSetView"
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is FavouritesSetView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New FavouritesSetView
                    newTile = True
                End If
            Case "QuickPlayView"
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is QuickPlayView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New QuickPlayView
                    newTile = True
                End If
            Case "MediaPreviewView"
                showSystemInfo = True
                newView = previousTiles.Where(Function(p) TypeOf (p) Is MediaPreviewView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New MediaPreviewView
                    newTile = True
                End If
            Case "HtmlDisplayView"
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is HtmlDisplayView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New HtmlDisplayView
                    newTile = True
                End If
            Case "QuickRecorderView"
                showSystemInfo = True
                newView = previousTiles.Where(Function(p) TypeOf (p) Is QuickRecorderView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New QuickRecorderView
                    newTile = True
                End If
            Case "EncoderView"
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is EncoderView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New EncoderView
                    newTile = True
                End If
            Case "AudioMonitorView"
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is AudioMonitorView).FirstOrDefault
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New AudioMonitorView
                    newTile = True
                End If
            Case "PadView"
                newView = previousTiles.Where(Function(p) TypeOf (p) Is PadView).FirstOrDefault
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New PadView(My.Application.PadMediaListPlayer)
                    Dim newPad As PadView = CType(newView, PadView)
                    If newPad IsNot Nothing Then
                        newPad.IsLogEnabled = My.Application.AllowedFeatures.LogEnabled
                    End If
                    newTile = True
                End If
            Case "LogView"
                ' When a feature is not allowed, Exit Select leaves newView as Nothing, so a
                ' disabled tile is shown in its place.
                If Not My.Application.AllowedFeatures.LogEnabled Then
                    Exit Select
                End If
                newView = previousTiles.Where(Function(p) TypeOf (p) Is LogView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New LogView
                    newTile = True
                End If
            Case "AutoPlayerView"
                If Not My.Application.AllowedFeatures.AutoPlayer Then
                    Exit Select
                End If
                newView = previousTiles.Where(Function(p) TypeOf (p) Is AutoPlayerView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New AutoPlayerView
                    newTile = True
                End If
            Case "SplitStationView"
                'Exit this case and default to Myriad screen
                If Not My.Application.AllowedFeatures.LogEnabled Then
                    Exit Select
                End If
                newView = previousTiles.Where(Function(p) TypeOf (p) Is SplitStationView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New SplitStationView
                    newTile = True
                End If

            Case "SplitManagerView"
                'Exit this case and default to Myriad screen
                If Not My.Application.AllowedFeatures.LogEnabled Then
                    Exit Select
                End If
                newView = previousTiles.Where(Function(p) TypeOf (p) Is SplitManagerView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New SplitManagerView
                    newTile = True
                End If

            Case "MediaItemInfoView"
                newView = previousTiles.Where(Function(p) TypeOf (p) Is MediaItemInfoView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New MediaItemInfoView
                    newTile = True
                End If

            Case "DashboardView"
                ' This tile depends on the LogPlayout feature, whereas the log and split tiles
                ' above depend on LogEnabled.
                If Not My.Application.AllowedFeatures.LogPlayout Then
                    Exit Select
                End If
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is DashboardView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New DashboardView
                    newTile = True
                End If

            Case "SegueEditorView"
                If Not My.Application.AllowedFeatures.SegueEditor Then
                    Exit Select
                End If
                showSystemInfo = True
                newView = previousTiles.Where(Function(p) TypeOf (p) Is SegueEditorView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New SegueEditorView
                    newTile = True
                End If
            Case "MediaPlayersView"

                showSystemInfo = False
                Dim newPlayersView As MediaPlayersView = previousTiles.Where(Function(p) TypeOf (p) Is MediaPlayersView).FirstOrDefault()
                If newPlayersView IsNot Nothing Then
                    previousTiles.Remove(newPlayersView)
                Else
                    newPlayersView = New MediaPlayersView
                    newTile = True
                End If
                newView = newPlayersView
            Case "MediaPlayersFadersView"
                showSystemInfo = False

                Dim newPlayersFadersView As MediaPlayersFadersView = previousTiles.Where(Function(p) TypeOf (p) Is MediaPlayersFadersView).FirstOrDefault()
                If newPlayersFadersView IsNot Nothing Then
                    previousTiles.Remove(newPlayersFadersView)
                Else
                    newPlayersFadersView = New MediaPlayersFadersView
                    newTile = True
                End If
                newView = newPlayersFadersView
            Case "MiniMediaPlayersView"
                showSystemInfo = False
                Dim newMiniMediaPlayersView As MiniMediaPlayersView = previousTiles.Where(Function(p) TypeOf (p) Is MiniMediaPlayersView).FirstOrDefault()
                If newMiniMediaPlayersView IsNot Nothing Then
                    previousTiles.Remove(newMiniMediaPlayersView)
                Else
                    newMiniMediaPlayersView = New MiniMediaPlayersView
                    newTile = True
                End If
                newView = newMiniMediaPlayersView
            Case "SmartInfoView"
                showSystemInfo = False
                newView = previousTiles.Where(Function(p) TypeOf (p) Is SmartInfoView).FirstOrDefault()
                If newView IsNot Nothing Then
                    previousTiles.Remove(newView)
                Else
                    newView = New SmartInfoView(My.Application.SmartInfoEngines)
                    newTile = True
                End If
            Case Else
                ' An unknown type name shows a warning and then falls through to the disabled tile
                ' below.
                MessageBox.Show(String.Format(Localisation.My.Resources.GeneralResources.SelectedLayoutContainsAnUnknownTileTypeColonText, tile.Type), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End Select
        ' Any missing view is replaced by a DisabledTileView, counted as new. Its caption changes
        ' only when the invalid-tile text is non-blank.
        If newView Is Nothing Then
            Dim cInvalidTile As New DisabledTileView
            If Not String.IsNullOrWhiteSpace(MyriadInvalidTile) Then
                cInvalidTile.DisabledCaption = MyriadInvalidTile
            End If
            newView = cInvalidTile
            newTile = True
        End If
        If newTile Then
            _NumberNewTiles += 1
        Else
            _NumberReUsedTiles += 1
        End If
        If newView IsNot Nothing Then

            SetFrameworkElementCulture(newView)
            ' Tile settings are applied only when the folder of the layout file is known, and that
            ' folder is passed along with them.
            If layoutPath > "" Then
                newView.SetXml(tile.TileSettings, layoutPath)
            End If

            ' A non-negative lock on the view overrides the default station for the header text,
            ' the setup call and the reuse wiring below.
            If TypeOf (newView) Is IViewTileStation Then
                Dim tmpTile As IViewTileStation = CType(newView, IViewTileStation)
                If tmpTile.LockToStationId >= 0 Then
                    tileStationId = tmpTile.LockToStationId
                End If
            End If
            ' A station lookup that finds nothing gives empty strings, so the placeholders are
            ' replaced with nothing.
            Dim tileStationName As String = If(My.Application.MyriadDatabase.GetStationInfo(tileStationId)?.StationName, "")
            Dim tileStationTagline As String = If(My.Application.MyriadDatabase.GetStationInfo(tileStationId)?.Tagline, "")

            Dim cControl As Control = newView
            If showSystemInfo Then
                cControl.SetResourceReference(Windows.FrameworkElement.StyleProperty, "MainWindowTileStyle")
            Else
                cControl.SetResourceReference(Windows.FrameworkElement.StyleProperty, "MainWindowNonFocusableTileStyle")
            End If

            Select Case container.Type
                Case Container.ContainerTypeEnum.tab
                    Dim rti As New RadTabItem()
                    ' Force update of the RadTabItem Header from a previous layout!!
                    Dim strTemp As String = If(tile.Header, "")
                    ' A header containing {Station is expanded once, case-insensitively, and set
                    ' as fixed text. For example, "{stationname} Log" for a station named North
                    ' becomes "North Log". Any other header is bound to tile.Header and follows
                    ' its changes.
                    If strTemp.IndexOf("{Station", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                        strTemp = Replace(strTemp, "{StationName}", tileStationName, 1, -1, CompareMethod.Text)
                        strTemp = Replace(strTemp, "{StationTagline}", tileStationTagline, 1, -1, CompareMethod.Text)
                        rti.Header = strTemp
                    Else
                        Dim headerBinding As New Binding()
                        headerBinding.Source = tile
                        headerBinding.Path = New PropertyPath("Header")
                        headerBinding.Mode = BindingMode.OneWay
                        headerBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                        BindingOperations.SetBinding(rti, HeaderedContentControl.HeaderProperty, headerBinding)
                    End If


                    rti.SetResourceReference(Windows.FrameworkElement.StyleProperty, "MainWindowRadTabItemStyle")
                    ' Tab tiles get their own RadTabItem as holder, while other tiles use the
                    ' container's ContentControl itself. That is why SelectLayout adds only one
                    ' tile to a non-tab container.
                    tile.ViewHolder = rti
                Case Else
                    tile.ViewHolder = CType(container.View, ContentControl)
            End Select
            ' Content and View are set only after the holder exists; RemoveTileFromContainer
            ' clears these same references.
            newView.IsRibbonMinimised = tile.RibbonIsMinimised
            tile.ViewHolder.Content = newView
            tile.View = newView

            ' New views get one-off setup from the application, with the database and the station
            ' id. Reused views keep their state and only have their links to the application,
            ' station, engine, split objects and view models refreshed before RestartTile.
            If newTile Then
                'Do Some One-Off Initial Startup stuff on a new Tile

                'OK So Youve created a new Tile object - do any initial Setup for it here:
                My.Application.SetupViewTile(newView, MyriadDatabaseBasic, tileStationId)
            Else
                'Setup Existing Views created on a previous layout that are being re-used
                If TypeOf (newView) Is IViewTileDatabase Then
                    Dim mdbTile As IViewTileDatabase = CType(newView, IViewTileDatabase)
                    mdbTile.AppCallback = My.Application
                End If
                If TypeOf (newView) Is IViewTileStation Then
                    Dim mdbTile As IViewTileStation = CType(newView, IViewTileStation)
                    mdbTile.StationId = tileStationId
                End If

                ' Stationless Tiles:
                If TypeOf (newView) Is IViewTileQae Then
                    Dim mdbTile As IViewTileQae = CType(newView, IViewTileQae)
                    Dim QaeInfo As ActiveStationInfo = Nothing
                    If tileStationId >= 0 Then
                        My.Application.ActiveStations.TryGetValue(tileStationId, QaeInfo)
                    End If
                    ' The Qae is attached only when the station is in ActiveStations and the
                    ' view's StationId equals that station's id.
                    If QaeInfo IsNot Nothing AndAlso mdbTile.StationId = QaeInfo.StationInfo.StationId Then
                        mdbTile.Qae = QaeInfo.Qae
                    End If
                End If

                If TypeOf (newView) Is IViewTileEngine Then
                    Dim xc As IViewTileEngine = CType(newView, IViewTileEngine)
                    Dim newMediaEngine As MediaEngine = Nothing
                    If TypeOf (newView) Is IViewTileStation Then
                        Dim mdbTile As IViewTileStation = CType(newView, IViewTileStation)
                        ' A view locked to an active station gets that station's engine; otherwise
                        ' it gets the application's shared engine.
                        If mdbTile.LockToStationId >= 0 AndAlso My.Application.ActiveStations.ContainsKey(mdbTile.LockToStationId) Then
                            newMediaEngine = My.Application.ActiveStations(mdbTile.LockToStationId).MediaEngine
                        End If
                    End If
                    If newMediaEngine Is Nothing Then
                        newMediaEngine = My.Application.MediaEngine
                    End If
                    xc.MediaEngine = CType(newMediaEngine, MediaEngine)
                    xc.PadMediaList = My.Application.PadMediaListPlayer?.MediaList
                End If
                If TypeOf (newView) Is IViewTileSplitStation Then
                    Dim xc As IViewTileSplitStation = CType(newView, IViewTileSplitStation)

                    Dim SplitInfo As ActiveStationInfo = Nothing
                    If tileStationId >= 0 Then
                        My.Application.ActiveStations.TryGetValue(tileStationId, SplitInfo)
                    End If

                    If SplitInfo IsNot Nothing AndAlso xc.StationId = SplitInfo.StationInfo.StationId Then
                        xc.SplitPlayer = CType(SplitInfo.LocalSplitPlayer, SplitPlayerBase)
                    End If
                End If

                If TypeOf (newView) Is IViewTileSplitManager Then
                    Dim xc As IViewTileSplitManager = CType(newView, IViewTileSplitManager)
                    Dim SplitInfo As ActiveStationInfo = Nothing
                    If tileStationId >= 0 Then
                        My.Application.ActiveStations.TryGetValue(tileStationId, SplitInfo)
                    End If
                    ' TypeOf on a Nothing SplitInfo gives False, so a missing station skips the
                    ' assignment.
                    If TypeOf (SplitInfo?.SplitManager) Is SplitManager Then
                        If xc.StationId = SplitInfo.StationInfo.StationId Then
                            xc.SplitManager = CType(SplitInfo.SplitManager, SplitManager)
                        End If
                    End If
                End If
                If TypeOf (newView) Is FavouritesSetView Then
                    Dim xc As FavouritesSetView = CType(newView, FavouritesSetView)
                    xc.ViewModel = My.Application.Favourites
                End If
                If TypeOf (newView) Is AutoPlayerView Then
                    Dim xc As AutoPlayerView = CType(newView, AutoPlayerView)
                    xc.ViewModel = My.Application.AutoPlayerViewModel
                End If
                Try
                    ' Exceptions from a restart are ignored, so one view that throws does not stop
                    ' the rest of the layout from being built.
                    newView.RestartTile()
                Catch ex As Exception
                End Try

            End If
            ' Preferences are applied only when there is a user. The key rebuilt here mirrors
            ' GetAllCurrentTilePreferences: the type name plus the index among same-type views in
            ' ActiveTiles. A view absent from ActiveTiles gets index -1 and is reset.
            If _CurrentUser IsNot Nothing Then
                If TypeOf (newView) Is IViewTilePreferences Then
                    ' Find the index of this tile among the active tiles of the same type
                    Dim tileType As Type = newView.GetType
                    Dim tileIndex As Integer = My.Application.ActiveTiles.Where(Function(p) p.GetType = tileType).Select(Function(p) p).ToList.IndexOf(newView)
                    ' Load Tile Preferences

                    Dim cTilePrefs As PreferencesBase = Nothing
                    If tileIndex >= 0 Then

                        Try
                            ' Build key string of tile type
                            Dim strTileKey As String = TypeName(newView) & "." & tileIndex.ToInvariantString
                            If newTilePreferences IsNot Nothing AndAlso newTilePreferences.ContainsKey(strTileKey) Then
                                cTilePrefs = newTilePreferences(strTileKey)
                            End If
                        Catch ex As Exception

                        End Try

                    End If
                    ' With no stored entry the view is reset to defaults, so a reused view does
                    ' not keep preferences from the previous layout.
                    If cTilePrefs Is Nothing Then
                        CType(newView, IViewTilePreferences).ResetPreferences()
                    Else
                        CType(newView, IViewTilePreferences).TilePreferences = cTilePrefs
                    End If
                End If
            End If
        End If

        ' In a tab container, only the first tile is selected and made visible; later tabs are
        ' added unselected.
        Select Case container.Type
            Case Container.ContainerTypeEnum.tab
                Dim tcTile As RadTabControl = CType(container.View, RadTabControl)
                tcTile.Items.Add(tile.ViewHolder)
                If tile Is container.Tiles.FirstOrDefault Then
                    tcTile.SelectedItem = tile.ViewHolder
                    tile.ViewHolder.Visibility = Visibility.Visible
                End If
            Case Else
                Dim tcTile As ContentControl = CType(container.View, ContentControl)
                tile.ViewHolder.Visibility = Visibility.Visible
        End Select

    End Sub

    ''' <summary>
    ''' Detaches every view from the active layout and returns the views for reuse or teardown. The
    ''' loops walk copies because the remove methods take tiles out of container.Tiles and
    ''' containers out of screen.Containers. Afterwards the screens remain but hold no containers
    ''' and no panel. Returns Nothing when there is no layout or an exception occurs.
    ''' </summary>
    Friend Function RemoveActiveLayoutTiles() As List(Of IViewTile)

        BRDebug.EnterMethod()
        If _ActiveLayout Is Nothing Then
            BRDebug.ExitMethod("No active layout")
            Return Nothing
        End If
        Try
            Dim allTiles As New List(Of IViewTile)
            For Each cScreen As LayoutScreen In _ActiveLayout.Screens.ToList
                For Each cContainer As Container In cScreen.Containers.ToList
                    For Each cTile As Tile In cContainer.Tiles.ToList
                        If cTile.View IsNot Nothing Then
                            allTiles.Add(cTile.View)
                            RemoveTileFromContainer(cTile, cContainer)
                        End If
                    Next
                    RemoveContainerFromScreen(cContainer, cScreen)
                Next
                cScreen.View = Nothing
            Next

            BRDebug.ExitMethod()
            Return allTiles
        Catch ex As Exception
            BRDebug.ReportError("removing all active tiles from the Layout", ex, True)
            BRDebug.ExitMethod("failed")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes the container out of the screen's list and its holder out of the screen's panel, then
    ''' clears container.View. With a Nothing screen or a Nothing container view, the parts that
    ''' need them are skipped.
    ''' </summary>
    Friend Sub RemoveContainerFromScreen(container As Container, screen As LayoutScreen)
        If screen?.Containers IsNot Nothing Then
            screen?.Containers.Remove(container)
        End If
        If container?.View IsNot Nothing Then
            If screen?.View IsNot Nothing Then
                screen.View?.Children.Remove(container.View)
            End If
            container.View = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Clears the holder's content first, because a WPF element can have only one logical parent;
    ''' without this, a reused view could not be placed in a new holder. A tab item is then removed
    ''' from its tab control, and a ContentControl is emptied only if it holds this holder. Finally
    ''' the tile's references are cleared and the tile leaves the container's list.
    ''' </summary>
    Friend Sub RemoveTileFromContainer(tile As Tile, container As Container)
        If tile Is Nothing OrElse tile.ViewHolder Is Nothing Then
            Exit Sub
        End If
        tile.ViewHolder.Content = Nothing
        If TypeOf (tile.ViewHolder) Is RadTabItem Then
            Dim rTab As RadTabControl = CType(tile.ViewHolder.Parent, RadTabControl)
            Try
                rTab.Items.Remove(tile.ViewHolder)
            Catch ex As Exception

            End Try
        Else
            Dim rTab As ContentControl = TryCast(container.View, ContentControl)
            If rTab IsNot Nothing AndAlso rTab.Content Is tile.ViewHolder Then
                rTab.Content = Nothing
            End If
        End If
        tile.ViewHolder = Nothing
        tile.View = Nothing
        If container IsNot Nothing Then
            container.Tiles.Remove(tile)
        End If
    End Sub
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Dispatcher on which SelectLayoutByIndex queues its selections.
    ''' </summary>
    Private ReadOnly _Dispatcher As Dispatcher
    Private ReadOnly _AppComponentName As String = ""
    ''' <summary>
    ''' Private so that a LayoutManager cannot be created without the dispatcher, path and screen
    ''' settings.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The screen range used by ProcessUserLogin to work out the system aspect ratio, fixed in the
    ''' constructor.
    ''' </summary>
    Friend NumberScreens As Integer
    Friend FirstScreenNumber As Integer
    ''' <summary>
    ''' Command-line switches can override the screen settings: /Screen or /Monitor sets the first
    ''' screen and /MaxScreens or /MaxMonitors sets the count, each followed by = and a number.
    ''' Layouts are loaded immediately when a local path is given.
    ''' </summary>
    Public Sub New(dispatcher As System.Windows.Threading.Dispatcher, localLayoutsPath As String, firstScreen As Integer, numberScreens As Integer, databaseBasic As MyriadDatabaseBase, appComponentName As String)
        _Dispatcher = dispatcher
        _LocalLayoutsPath = localLayoutsPath
        _AppComponentName = appComponentName
        MyriadDatabaseBasic = databaseBasic


        Dim useFirstScreen As Integer = firstScreen
        If Environment.CommandLine.IndexOf("/Screen", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            useFirstScreen = CInt(Val(GetStringSection2(Environment.CommandLine, "/Screen", "=")))
        ElseIf Environment.CommandLine.IndexOf("/Monitor", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            useFirstScreen = Val(GetStringSection2(Environment.CommandLine, "/Monitor", "="))
        End If
        ' ToRange is given the bounds 1 and the number of attached screens, counted through
        ' Windows Forms.
        useFirstScreen = ToRange(useFirstScreen, 1, Forms.Screen.AllScreens.Count)

        ' Before any override, the count is at least 1 and no more than the screens from the first
        ' screen onward. With 3 screens, first screen 2 and numberScreens 4, Min(4, 3 - 2 + 1)
        ' gives 2.
        Dim useMaxScreens As Integer = Math.Min(Max(numberScreens, 1), Forms.Screen.AllScreens.Count - useFirstScreen + 1)
        If Environment.CommandLine.IndexOf("/MaxScreens", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            useMaxScreens = CInt(Val(GetStringSection2(Environment.CommandLine, "/MaxScreens", "=")))
        ElseIf Environment.CommandLine.IndexOf("/MaxMonitors", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            useMaxScreens = Val(GetStringSection2(Environment.CommandLine, "/MaxMonitors", "="))
        End If
        ' An override from the command line goes through the same upper bound as the computed
        ' default.
        useMaxScreens = ToRange(useMaxScreens, 1, Forms.Screen.AllScreens.Count - useFirstScreen + 1)
        NumberScreens = useMaxScreens
        FirstScreenNumber = useFirstScreen
        If _LocalLayoutsPath > "" Then
            LoadLayouts()
        End If

    End Sub

#End Region

    'Returns True if the layout has been successfully deleted (down to the Windows recycle bin) - will choose a different layout after deleting
    Public Function DeleteLayout(filename As String) As Boolean
        ' A bare name is taken as relative to the local layouts folder; a path with a directory is
        ' used as given. After deleting with error dialogs only, the lists are reloaded and the
        ' first remaining layout is selected, which does nothing if none remain. Returns False
        ' when the file is missing or the delete throws.
        Dim fullfilename As String = filename
        If String.IsNullOrWhiteSpace(IO.Path.GetDirectoryName(filename)) Then
            fullfilename = IO.Path.Combine(_LocalLayoutsPath, filename)
        End If
        If IO.File.Exists(fullfilename) Then
            Try
                My.Computer.FileSystem.DeleteFile(fullfilename, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                LoadLayouts()
                SelectLayout(AllLocalLayoutInfos.FirstOrDefault)
                Return True
            Catch ex As Exception
                BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.DeletingLayout0Text, fullfilename), ex, False)
                Return False
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' The result of one folder scan: infos for layouts that loaded with an acceptable version, and
    ''' the bare file names of the rest.
    ''' </summary>
    Private Class ReadAllLayoutsResults
        Public ReadOnly Layouts As New List(Of LayoutInfo)
        Public ReadOnly RejectedFiles As New List(Of String)
    End Class

    ''' <summary>
    ''' Resolves the name the same way ResolveLayoutFullFilename does and gives False when
    ''' resolution returns Nothing.
    ''' </summary>
    Public Function CheckLayoutFileExists(filename As String) As Boolean
        Dim fullLayoutFile As String = ResolveLayoutFullFilename(filename)
        If fullLayoutFile Is Nothing Then
            Return False
        Else
            Return CheckFileExists(fullLayoutFile)
        End If
    End Function


    ''' <summary>
    ''' Turns a layout name into a full path. Any extension other than exactly .xml is replaced, so
    ''' Studio becomes Studio.xml and Studio.XML becomes Studio.xml. A name without a directory is
    ''' placed in the local layouts folder. Any exception gives Nothing.
    ''' </summary>
    Public Function ResolveLayoutFullFilename(filename As String) As String
        Try
            If IO.Path.GetExtension(filename) <> ".xml" Then
                filename = IO.Path.ChangeExtension(filename, "xml")
            End If
            If IO.Path.GetDirectoryName(filename) > "" Then
                Return filename
            End If
            Return IO.Path.Combine(Me.LocalLayoutsPath, filename)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
End Namespace
