' Backs a WPF settings dialog for the local media cache. The Settings setter unpacks a
' LocalSyncSettings into bindable state: provider type, provider settings, and an observable list
' of sync-item view models, plus a detached copy of the original items. Commands add, edit and
' delete items through SyncItemsWindow, and list selection and provider-settings changes
' re-evaluate which commands are enabled. On OK the handler validates the backup path, the item
' count and the notification recipients. If items were edited or deleted, it compares the media
' IDs cached before and after and may delete media files that are no longer needed, then writes
' the items back and hands the provider to the sync engine. Settings must be assigned before OK is
' pressed, because the OK path reads it and the provider it holds.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.MyriadSyncCore6.Ui
Imports Newtonsoft.Json
Imports Prism.Commands

Public Class LocalSyncSettingsWindow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Holds one settings object per provider type. The constructor seeds only LocalCache, and the
    ''' SyncProviderType setter looks the new type up here, so every type that can be selected needs
    ''' an entry first.
    ''' </summary>
    Private ReadOnly _providerSettingsCache As New Dictionary(Of SyncProvidersEnum, SyncProviderSettingsBase)
    ''' <summary>
    ''' Detached snapshot of the items as they were when Settings was assigned;
    ''' ShowChangedItemsWarningAsync compares it with the current list.
    ''' </summary>
    Private _originalSyncItems As List(Of MediaSyncGroupBase)

    ''' <summary>
    ''' Set by EditItem and DeleteItem; OK runs the cache comparison and clean-up only when this is
    ''' True.
    ''' </summary>
    Private _IsItemsEdited As Boolean

    Public Sub New()
        InitializeComponent()
        Me._providerSettingsCache.Add(SyncProvidersEnum.LocalCache, New LocalCacheProviderSettings)
    End Sub

    Public ReadOnly Property IsPlayoutBackup As Boolean
        Get
            Return False
        End Get
    End Property

    Private _BrowseForTransferDBBackupsPathCommand As DelegateCommand
    Public ReadOnly Property BrowseForTransferDBBackupsPathCommand As DelegateCommand
        Get
            ' Built on first access so the CanExecute delegate can read ProviderSettings, which
            ' exists only once Settings has been assigned.
            If Me._BrowseForTransferDBBackupsPathCommand Is Nothing Then
                Me._BrowseForTransferDBBackupsPathCommand = New DelegateCommand(AddressOf BrowseForTransferDBBackupsPath, AddressOf CanBrowseForTransferDBBackupsPath)
            End If
            Return Me._BrowseForTransferDBBackupsPathCommand
        End Get
    End Property
    ''' <summary>
    ''' Browsing is offered only while backup transfer is switched on. The ProviderSettings
    ''' PropertyChanged handler re-queries this, so toggling TransferDBBackups enables or disables
    ''' the command immediately.
    ''' </summary>
    Private Function CanBrowseForTransferDBBackupsPath() As Boolean
        Return Me.ProviderSettings IsNot Nothing AndAlso Me.ProviderSettings.TransferDBBackups
    End Function
    Private Sub BrowseForTransferDBBackupsPath()
        Dim result = BrowseForFolder.ShowDialog(Me, MyriadDatabaseCore6.My.Resources.BackupResources.SelectSourceFolderOfDatabaseBackupsText, Me.ProviderSettings.TransferDBBackupsSourcePath)
        ' An empty or absent result, as when the folder dialog is cancelled, leaves the current
        ' source path unchanged.
        If result > "" Then
            Me.ProviderSettings.TransferDBBackupsSourcePath = result
        End If
    End Sub

    Public ReadOnly Property TransferDBBackupsInfo As String
        Get
            Return MyriadSyncCore6.My.Resources.SyncResources.ThisWillCopyMyriadDatabaseBackupsFromTheServerToThisComputerText
        End Get
    End Property

    ''' <summary>The program's version, shown at the foot of the window.</summary>
    Public ReadOnly Property Version As String
        Get
            Return GetApplicationInformationalVersion(True)
        End Get
    End Property

    Public ReadOnly Property AvailableProviderTypes As List(Of EnumerationExtension.EnumerationMember)
        Get
            ' A new list is built on every read and offers LocalCache as the only choice.
            Return New List(Of EnumerationExtension.EnumerationMember) From {
                New EnumerationExtension.EnumerationMember(SyncProvidersEnum.LocalCache)
                   }
        End Get
    End Property

    Public ReadOnly Property ProviderGroupBoxVisibility As Visibility
        Get
            Return Visibility.Collapsed
        End Get
    End Property

    ''' <summary>Shows a message about changing media ranges that will no longer be downloaded to the local sync cache.</summary>
    ''' <returns>True if user wants to continue saving the settings. False to cancel.</returns>
    Private Function ShowChangedItemsWarningAsync(databaseMediaRanges As List(Of MediaRange), progressWin As Common6.UI.ProgressBarWindow) As Boolean
        ' Both lists hold individual media IDs, expanded from ranges and item types, so old and
        ' new selections can be compared ID by ID.
        Dim originalIDs As New List(Of Integer)
        Dim currentIDs As New List(Of Integer)

        Using New Common6.WaitCursor

            ' get all existing IDs
            For Each SyncItem As MediaSyncGroupBase In Me._originalSyncItems
                Select Case SyncItem.SyncItemType
                    Case SyncItemTypesEnum.Range
                        Dim rangeItem = DirectCast(SyncItem, MediaSyncGroupMediaRange)
                        ' Inclusive expansion, so a range of 10 to 12 adds 10, 11 and 12. The
                        ' count is End minus Start plus 1, so an end below start minus one gives a
                        ' negative count, which Enumerable.Range rejects.
                        originalIDs.AddRange(Enumerable.Range(rangeItem.MediaStartID, (rangeItem.MediaEndID) - rangeItem.MediaStartID + 1))
                    Case SyncItemTypesEnum.ItemType
                        Dim mediaTypeItem = DirectCast(SyncItem, MediaSyncGroupMediaType)
                        ' An item-type entry has no IDs of its own; it covers every database range
                        ' whose ItemType matches, and each of those ranges is expanded in full.
                        For Each mr In databaseMediaRanges.Where(Function(r) r.ItemType = mediaTypeItem.MediaItemType).ToList
                            originalIDs.AddRange(Enumerable.Range(mr.StartId, (mr.EndId - mr.StartId) + 1))
                        Next
                End Select
            Next
            ' Remove duplicates
            originalIDs = originalIDs.Distinct.ToList

            ' Same expansion as above, applied to the models currently shown in the list,
            ' including any replaced by EditItem.
            For Each SyncItem As MediaSyncItemsViewModel In Me.SyncItems
                Select Case SyncItem.Model.SyncItemType
                    Case SyncItemTypesEnum.Range
                        Dim rangeItem = DirectCast(SyncItem.Model, MediaSyncGroupMediaRange)
                        currentIDs.AddRange(Enumerable.Range(rangeItem.MediaStartID, (rangeItem.MediaEndID) - rangeItem.MediaStartID + 1))
                    Case SyncItemTypesEnum.ItemType
                        Dim mediaTypeItem = DirectCast(SyncItem.Model, MediaSyncGroupMediaType)
                        For Each mr In databaseMediaRanges.Where(Function(r) r.ItemType = mediaTypeItem.MediaItemType).ToList
                            currentIDs.AddRange(Enumerable.Range(mr.StartId, (mr.EndId - mr.StartId) + 1))
                        Next
                End Select
            Next
            ' Remove duplicates
            currentIDs = currentIDs.Distinct.ToList

            ' get the diff.
            Dim missingFromCurrent = originalIDs.Except(currentIDs)
            ' IDs present before but absent now. For example, an original range of 1 to 5 edited
            ' to 3 to 5 leaves 1 and 2, so the prompt reports 2 items; if nothing is missing,
            ' saving proceeds without prompts or deletion.
            If Not missingFromCurrent.Any Then
                Return True
            End If

            ' prompt user to save settings?
            Dim promptMsg As New StringBuilder
            promptMsg.AppendLine(MyriadSyncCore6.My.Resources.SyncResources.ModsMadeToMediaSyncItemsWillResultInTheseChangesColonText).AppendLine()
            promptMsg.AppendLine(String.Format(MyriadSyncCore6.My.Resources.SyncResources.ValueMediaItemsWillNoLongerBeCachedText, missingFromCurrent.Count)).AppendLine()
            ' The media folder is the provider's cache path, then the profile name, then Media. It
            ' comes from the running sync engine's settings, not from the settings being edited
            ' here.
            Dim mediaFilesDirectory As String = IO.Path.Combine(SyncAppContext.Current.SyncEngine.Settings.SyncProvider.CachePath, SyncAppContext.Current.ProfileName, "Media")
            promptMsg.AppendLine(String.Format(MyriadSyncCore6.My.Resources.SyncResources.WouldYouLikeCachedCopiesOfMediaFilesToBeDeletedFromLocalCacheValuePromptText, mediaFilesDirectory))
            ' Two separate Yes/No confirmations are required. Answering No to either returns
            ' False, so OK aborts and nothing is deleted or saved.
            If MessageBox.Show(promptMsg.ToString, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Return False
            If MessageBox.Show(MyriadSyncCore6.My.Resources.SyncResources.SureYouWantToSaveChangesAndDeleteUnNeededMediaFromYourLocalCachePromptText, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Return False

            ' Every file under the media folder, including subfolders, is examined, not only files
            ' for the IDs counted in the prompt.
            Dim filePaths = IO.Directory.EnumerateFiles(mediaFilesDirectory, "*.*", IO.SearchOption.AllDirectories)
            Dim toDeleteFiles As New Dictionary(Of Integer, List(Of String))
            For Each f In filePaths
                ' The ID is taken from the digits among the first eight characters of the file
                ' name, joined together. For example, 00001234_a gives 1234 and 12ab34cd gives
                ' 1234. At most eight digits are read, so the value always fits in an Integer.
                Dim fn As Double = Val(Join(IO.Path.GetFileNameWithoutExtension(f).Take(8).Where(Function(c) Char.IsNumber(c)).Select(Function(c) c.ToString).ToArray, ""))
                ' Any file whose parsed ID is not in the current selection is queued. Files are
                ' grouped by ID so that several files sharing one ID are handled together.
                If fn >= 0 AndAlso Not currentIDs.Contains(CInt(fn)) Then
                    If Not toDeleteFiles.ContainsKey(CInt(fn)) Then
                        toDeleteFiles.Add(CInt(fn), New List(Of String) From {f})
                    Else
                        toDeleteFiles(CInt(fn)).Add(f)
                    End If
                End If
            Next
            ' Compared against the lower-cased extension, so .BAK files are kept as well.
            Dim doNotDeleteExtensions As New List(Of String) From {".bak"}

            progressWin.Progress.CurrentActionCaption = MyriadSyncCore6.My.Resources.SyncResources.DeletingMediaFilesFromLocalCacheEllipsisText
            For i As Integer = 0 To toDeleteFiles.Keys.Count - 1
                ' Floating-point division. With 4 IDs the bar shows 0, 25, 50 and 75, advancing
                ' once per ID group rather than once per file.
                progressWin.Progress.CurrentActionProgress = (i / toDeleteFiles.Keys.Count) * 100
                Dim key As Integer = toDeleteFiles.Keys(i)
                Dim files As List(Of String) = toDeleteFiles(key)
                For Each f In files
                    If Not doNotDeleteExtensions.Contains(IO.Path.GetExtension(f).ToLower) Then
                        ' A failed delete is reported and the loop moves on, so one locked file
                        ' does not stop the rest and the method still returns True.
                        Try
                            GeneralEx.DFSDelete(f)
                        Catch ex As Exception
                            ReportError($"deleting un-needed LocalSync file {f}", ex, True)
                        End Try
                    End If
                Next
            Next
        End Using

        Return True
    End Function


#Region "LOCAL COMPUTER SETTINGS"
    Dim _Settings As LocalSyncSettings
    Public Property Settings As LocalSyncSettings
        Get
            Return Me._Settings
        End Get
        Set(value As LocalSyncSettings)
            ' The body runs when no settings were held or a different object arrives. Reassigning
            ' an equal object does nothing, so the items are not rebuilt.
            If Me._Settings Is Nothing OrElse Not Me._Settings.Equals(value) Then
                Me._Settings = value
                If Me._Settings IsNot Nothing Then
                    ' Settings without a provider get a LocalCache provider. Setting
                    ' SyncProviderType first switches ProviderSettings to the cached default
                    ' object, which then becomes the provider's settings.
                    If Me._Settings.SyncProvider Is Nothing Then
                        Me._Settings.SyncProvider = New LocalCacheProvider(SyncAppContext.Current)
                        Me.SyncProviderType = SyncProvidersEnum.LocalCache
                        Me._Settings.SyncProvider.Settings = Me._providerSettingsCache(Me.SyncProviderType)        ' Set properties with default values.
                    End If
                    Dim ps = Me._Settings.SyncProvider.Settings
                    ' Each view model wraps the provider's own model object, so the list starts
                    ' out sharing those objects.
                    Me.SyncItems = New ObjectModel.ObservableCollection(Of MediaSyncItemsViewModel)(From i In ps.MediaSyncItems Select New MediaSyncItemsViewModel() With {.Model = i})
                    ' Copying here, rather than keeping references, keeps the snapshot fixed even
                    ' if a shared model object is later changed, so the before/after comparison
                    ' stays valid.
                    Me._originalSyncItems = CopySyncItems(From vm In Me.SyncItems Select vm.Model)
                    Me.SyncProviderType = Me._Settings.SyncProvider.ProviderType
                End If
                ' Refreshes the cache entry so that switching provider type away and back returns
                ' this provider's actual settings, not the defaults.
                Me._providerSettingsCache(Me._Settings.SyncProvider.ProviderType) = Me._Settings.SyncProvider.Settings
                Me.ProviderSettings = Me._Settings.SyncProvider.Settings
                NotifyPropertyChanged("Settings")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds each item as a new object of the same kind, copying only the media type or the
    ''' start and end IDs. Items of any other kind are dropped; null or empty input gives an empty
    ''' list.
    ''' </summary>
    Private Function CopySyncItems(items As IEnumerable(Of MediaSyncGroupBase)) As List(Of MediaSyncGroupBase)
        If items Is Nothing OrElse Not items.Any Then Return New List(Of MediaSyncGroupBase)
        Dim newSyncItems As New List(Of MediaSyncGroupBase)
        For Each item In items
            Select Case item.SyncItemType
                Case SyncItemTypesEnum.ItemType
                    Dim ot = DirectCast(item, MediaSyncGroupMediaType)
                    newSyncItems.Add(New MediaSyncGroupMediaType With {.MediaItemType = ot.MediaItemType})
                Case SyncItemTypesEnum.Range
                    Dim ot = DirectCast(item, MediaSyncGroupMediaRange)
                    newSyncItems.Add(New MediaSyncGroupMediaRange With {.MediaStartID = ot.MediaStartID, .MediaEndID = ot.MediaEndID})
            End Select
        Next
        Return newSyncItems
    End Function


    Dim _SyncProviderType As SyncProvidersEnum
    Public Property SyncProviderType As SyncProvidersEnum
        Get
            Return _SyncProviderType
        End Get
        Set(value As SyncProvidersEnum)
            ' Switching type replaces ProviderSettings from the cache and re-queries every
            ' command's CanExecute, since the browse command depends on the new settings.
            If Not Me._SyncProviderType.Equals(value) Then
                Me._SyncProviderType = value
                NotifyPropertyChanged("SyncProviderType")
                Me.ProviderSettings = Me._providerSettingsCache(Me._SyncProviderType)
                RaiseAllDelegateCommandCanExecutes(Me)
            End If
        End Set
    End Property

    ''' <summary>
    ''' WithEvents moves the PropertyChanged subscription to whichever object is assigned, so the
    ''' handler below always listens to the current settings.
    ''' </summary>
    Private WithEvents _ProviderSettings As SyncProviderSettingsBase
    Public Property ProviderSettings As SyncProviderSettingsBase
        Get
            Return Me._ProviderSettings
        End Get
        Set(value As SyncProviderSettingsBase)
            ' The field changes only for a different object, but the notification is raised on
            ' every assignment, so bindings re-read even when the same object is set again.
            If Me._ProviderSettings Is Nothing OrElse Not Me._ProviderSettings.Equals(value) Then
                Me._ProviderSettings = value
            End If
            NotifyPropertyChanged("ProviderSettings")
        End Set
    End Property

#End Region

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Sets the window's language to the thread's culture so that bound numbers and dates are
        ' formatted for the user's locale.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        RemoveWindowControlBoxes(Me)
    End Sub

    ''' <summary>The items that are synchronised with local sync provider.</summary>
    Dim _SyncItems As New ObjectModel.ObservableCollection(Of MediaSyncItemsViewModel)
    Public Property SyncItems As ObjectModel.ObservableCollection(Of MediaSyncItemsViewModel)
        Get
            Return _SyncItems
        End Get
        Set(value As ObjectModel.ObservableCollection(Of MediaSyncItemsViewModel))
            If Me._SyncItems Is Nothing OrElse Not Me._SyncItems.Equals(value) Then
                Me._SyncItems = value
                NotifyPropertyChanged("SyncItems")
            End If
        End Set
    End Property

    Dim _AddSyncItemCommand As New DelegateCommand(AddressOf AddItem)
    Public ReadOnly Property AddSyncItemCommand As DelegateCommand
        Get
            Return _AddSyncItemCommand
        End Get
    End Property
    Private Sub AddItem()
        Dim w As New SyncItemsWindow With {.Owner = Me}
        ' New items always start as a media range; whether adding needs a confirmed dialog is
        ' decided by SyncItemsWindow.
        w.ViewModel = New MediaSyncItemsViewModel With {.Model = New MediaSyncGroupMediaRange}
        ' The view model is added only when the dialog returns True.
        If w.ShowDialog Then
            Me.SyncItems.Add(w.ViewModel)
        End If
    End Sub

    Dim _EditSyncItemCommand As New DelegateCommand(AddressOf EditItem, AddressOf CanEditItem)
    Public ReadOnly Property EditSyncItemCommand As DelegateCommand
        Get
            Return _EditSyncItemCommand
        End Get
    End Property
    Private Function CanEditItem() As Boolean
        ' The null-conditional operator covers calls made before the list control exists,
        ' returning False instead of throwing.
        Return Me.ItemsListView?.SelectedItem IsNot Nothing
    End Function
    Private Sub EditItem()
        Dim vm = TryCast(Me.ItemsListView.SelectedItem, MediaSyncItemsViewModel)
        If vm IsNot Nothing Then
            Dim w As New SyncItemsWindow With {.Owner = Me}
            ' A JSON round trip produces an independent copy of the model, typed by item kind, so
            ' a cancelled dialog leaves the listed item untouched.
            Dim json As String = JsonConvert.SerializeObject(vm.Model)
            Select Case vm.Model.SyncItemType
                Case SyncItemTypesEnum.Range
                    Dim model = JsonConvert.DeserializeObject(Of MediaSyncGroupMediaRange)(json)
                    w.ViewModel = New MediaSyncItemsViewModel With {.Model = model}
                Case SyncItemTypesEnum.ItemType
                    Dim model = JsonConvert.DeserializeObject(Of MediaSyncGroupMediaType)(json)
                    w.ViewModel = New MediaSyncItemsViewModel With {.Model = model}
            End Select
            If w.ShowDialog Then
                ' The edited copy replaces the view model's model object rather than altering the
                ' original in place.
                vm.Model = w.ViewModel.Model
                Me._IsItemsEdited = True
            End If
        End If
    End Sub

    Dim _DeleteSyncItemCommand As New DelegateCommand(AddressOf DeleteItem, AddressOf CanDeleteItem)
    Public ReadOnly Property DeleteSyncItemCommand As DelegateCommand
        Get
            Return _DeleteSyncItemCommand
        End Get
    End Property
    Private Function CanDeleteItem() As Boolean
        Return CanEditItem()
    End Function
    Private Sub DeleteItem()
        Dim vm = TryCast(Me.ItemsListView.SelectedItem, MediaSyncItemsViewModel)
        If vm IsNot Nothing Then
            If MessageBox.Show(Localisation.My.Resources.GeneralResources.DoYouWantToDeleteTheSelectedItemPromptText, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Me.SyncItems.Remove(vm)
                Me._IsItemsEdited = True
            End If
        End If
    End Sub

    Private Sub ItemsListView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles ItemsListView.SelectionChanged
        ' Edit and Delete depend on the selection, so both must re-query CanExecute whenever it
        ' changes.
        Me.EditSyncItemCommand.RaiseCanExecuteChanged()
        Me.DeleteSyncItemCommand.RaiseCanExecuteChanged()
    End Sub

    Private Sub ItemsListView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles ItemsListView.MouseDoubleClick
        ' Double-click follows the same rule as the command, acting only when an item is selected.
        If CanEditItem() Then EditItem()
    End Sub

    Private Sub _providerSettings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _ProviderSettings.PropertyChanged
        RaiseAllDelegateCommandCanExecutes(Me)
    End Sub

    Private Sub NotificationSubscriberHelpButton_Click(sender As Object, e As RoutedEventArgs) Handles NotificationSubscriberHelpButton.Click
        DbCoreShared.NotificationSubscriberHelp(Me)
    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' Runs after the base call, when the window handle exists, and hooks the background only
        ' under the dark theme.
        If TelerikMethods.Current.IsDarkTheme Then Common6.UI.BackgroundColourManager.HookWindowForBackground(Me)
    End Sub

    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click

        ' Checks run in order, and the first failure warns and returns without saving or closing:
        ' backup source path, then item count, then recipients.
        If Me.ProviderSettings.TransferDBBackups AndAlso String.IsNullOrWhiteSpace(Me.ProviderSettings.TransferDBBackupsSourcePath) Then
            MessageBox.Show(MyriadDatabaseCore6.My.Resources.BackupResources.ToSyncDatabasesValidSourceFolderMustBeSpecifiedText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If Me.SyncItems.Count = 0 Then
            MessageBox.Show(MyriadDatabaseCore6.My.Resources.BackupResources.NoMediaItemsHaveBeenSpecifiedText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        If Me.Settings.NotificationSubscriptions Is Nothing Then Me.Settings.NotificationSubscriptions = New List(Of Subscription)
        For Each ns As Subscription In Me.Settings.NotificationSubscriptions
            ' Blank or null recipients are removed and the rest are trimmed in place, so the
            ' cleaned list is what gets saved.
            ns.Recipients.RemoveAll(Function(r) String.IsNullOrWhiteSpace(If(r, "").Trim))
            ns.Recipients = ns.Recipients.Select(Function(r) r.Trim).ToList
            If ns.Recipients.Count = 0 Then Continue For
            For Each recipient In ns.Recipients
                Dim atIndex As Integer = recipient.IndexOf("@", StringComparison.CurrentCultureIgnoreCase)
                ' The position of the first @ decides the rule. A leading @ is rejected outright;
                ' an @ later in the text means an email address; no @ means the recipient must
                ' start with pushover: (any case).
                If atIndex = 0 Then
                    MessageBox.Show(Localisation.My.Resources.InternetResources.NotificationsTwitterRecipientsAreNoLongerSupportedText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                ElseIf atIndex >= 1 Then
                    ' recipient is email.
                    If Not ModGeneral.IsInRange(recipient.IndexOf(".", 2, StringComparison.InvariantCultureIgnoreCase), 1, recipient.Length - 2) Then
                        MessageBox.Show(String.Format(Localisation.My.Resources.InternetResources.NotificationsInvalidEmailAddressesForValueText, EnumFunctions.EnumDescription(ns.NotificationType)), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                        Return
                    End If
                Else
                    ' recipient must be pushover.
                    If Not recipient.StartsWith("pushover:", StringComparison.InvariantCultureIgnoreCase) Then
                        MessageBox.Show(String.Format(Localisation.My.Resources.InternetResources.NotificationsRecipientsMustStartWithText, EnumFunctions.EnumDescription(ns.NotificationType)), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                        Return
                    End If
                End If
            Next
        Next

        If Me._IsItemsEdited Then
            Dim progressWin As ProgressBarWindow = Nothing
            Try
                ' The progress window is shown before the database read so the user sees activity
                ' during the awaited call.
                progressWin = New ProgressBarWindow(New ProgressClass) With {.Owner = Me}
                progressWin.Show()
                progressWin.Progress.CurrentActionCaption = MyriadSyncCore6.My.Resources.SyncResources.ReadingLocalCacheEllipsisText
                Dim databaseMediaRanges = Await SyncAppContext.Current.SyncEngine.MyriadDatabase.Media.ReadMediaRangesAsync
                ' Returning here still runs Finally, so the progress window closes and the dialog
                ' stays open with nothing saved.
                If Not ShowChangedItemsWarningAsync(databaseMediaRanges, progressWin) Then
                    Return
                End If
            Catch ex As Exception
                ' A read or clean-up failure is reported but does not stop the save; execution
                ' continues to the write-back below.
                ReportError(MyriadSyncCore6.My.Resources.SyncResources.ReadingTheLocalCacheErrorText, ex, False)
            Finally
                If progressWin IsNot Nothing Then progressWin.Close()
            End Try
        End If

        Dim ps = ProviderSettings
        ' The edited list becomes the provider settings' items only now, so cancelling the dialog
        ' leaves the settings' item list unchanged.
        ps.MediaSyncItems = (From i In Me.SyncItems Select i.Model).ToList
        SyncAppContext.Current.SyncEngine.SyncProvider = Me._Settings.SyncProvider

        ' Setting DialogResult closes the dialog and reports success to the caller.
        Me.DialogResult = True
    End Sub

End Class
