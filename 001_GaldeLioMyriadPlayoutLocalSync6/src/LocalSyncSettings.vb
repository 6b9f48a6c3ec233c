Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Linq
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Settings
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadSyncCore6

''' <summary>
''' Represents the main configuration for this instance of MyriadPlayout
''' </summary>
Public Class LocalSyncSettings

    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Handles PropertyChanged events when a property is changed
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The ProfileName used to identify this settings file
    ''' </summary>
    Public ProfileName As String = "Profile1"

    ''' <summary>
    ''' The current SyncProvider that will fetch and update the Playout Library
    ''' </summary>
    Private _SyncProvider As SyncProviderBase

    ''' <summary>
    ''' Indicates whether we instruct MPC to start minimised
    ''' </summary>
    Private _StartMinimised As Boolean

    ''' <summary>
    ''' Indicates whether we instruct MPC to minimise the to system tray
    ''' </summary>
    Private _MinimiseToSystemTray As Boolean

    ''' <summary>
    ''' Determines whether this has been run before
    ''' </summary>
    Private _IsFirstRun As Boolean

    ''' <summary>
    ''' Holds the notification subscriptions used to filter what notifications we process
    ''' </summary>
    Private _NotificationSubscriptions As New List(Of Subscription)

    ''' <summary>
    ''' Set once the subscriptions have been read from the database: only then are they written back.
    ''' </summary>
    Private _NotificationSubscriptionsRead As Boolean

    ''' <summary>
    ''' Stores the name of the Myriad Database that we use to automatically login to when the application starts
    ''' </summary>
    Private _MyriadDatabaseName As String

    ''' <summary>
    ''' Holds the file name and path for the physical settings file
    ''' </summary>
    Private _SettingsFileName As String = ""

#Region "Properties"

    ''' <summary>
    ''' Raises the INotifyPropertyChange event when its called from within a property setter 
    ''' </summary>
    ''' <param name="propName">The name of the property that has changed</param>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Represents the current SyncProvider that will fetch and update the Playout Library
    ''' </summary>
    Public Property SyncProvider() As SyncProviderBase
        Get
            Return _SyncProvider
        End Get
        Set(value As SyncProviderBase)
            ' When the current value is Nothing, any assignment raises PropertyChanged, including
            ' assigning Nothing again.
            If Not _SyncProvider Is Nothing AndAlso _SyncProvider.Equals(value) Then Exit Property
            _SyncProvider = value
            NotifyPropertyChanged("SyncProvider")
        End Set
    End Property

    ''' <summary>
    ''' Indicates whether we instruct MPC to start minimised
    ''' </summary>
    Public Property StartMinimised() As Boolean
        Get
            Return _StartMinimised
        End Get
        Set(value As Boolean)
            ' Assigning the same value raises no event, so bound views aren't refreshed
            ' needlessly.
            If _StartMinimised.Equals(value) Then Exit Property
            _StartMinimised = value
            NotifyPropertyChanged("StartMinimised")
        End Set
    End Property

    ''' <summary>
    ''' Indicates whether we instruct MPC to minimise the to system tray
    ''' </summary>
    Public Property MinimiseToSystemTray() As Boolean
        Get
            Return _MinimiseToSystemTray
        End Get
        Set(value As Boolean)
            If _MinimiseToSystemTray.Equals(value) Then Exit Property
            _MinimiseToSystemTray = value
            NotifyPropertyChanged("MinimiseToSystemTray")
        End Set
    End Property


    ''' <summary>
    ''' Determines whether this has been run before
    ''' </summary>
    Public Property IsFirstRun As Boolean
        Get
            Return _IsFirstRun
        End Get
        Set(value As Boolean)
            If _IsFirstRun.Equals(value) Then Exit Property
            _IsFirstRun = value
            NotifyPropertyChanged("IsFirstRun")
        End Set
    End Property

    ''' <summary>
    ''' Holds the notification subscriptions used to filter what notifications we process
    ''' </summary>
    Public Property NotificationSubscriptions() As List(Of Subscription)
        Get
            Return _NotificationSubscriptions
        End Get
        Set(value As List(Of Subscription))
            ' When the current list is Nothing, any assignment raises PropertyChanged, including
            ' assigning Nothing again.
            If Not _NotificationSubscriptions Is Nothing AndAlso _NotificationSubscriptions.Equals(value) Then Exit Property
            _NotificationSubscriptions = value
            NotifyPropertyChanged("NotificationSubscriptions")
        End Set
    End Property

    ''' <summary>
    ''' Stores the name of the Myriad Database that we use to automatically login to when the application starts
    ''' </summary>
    Public Property MyriadDatabaseName() As String
        Get
            Return _MyriadDatabaseName
        End Get
        Set(value As String)
            _MyriadDatabaseName = value
        End Set
    End Property

#End Region

#Region "LocalSyncSettings"

    ''' <summary>
    ''' Loads the LocalCacheSettings from Xml
    ''' </summary>
    Private Sub ReadLocalCacheSettings(el As XElement, ByRef settings As LocalCacheProviderSettings)
        settings.AutoStart = XmlFn.ReadSettingFromXml(el, "autoStart", True)
        ' There is no separate enabled value in this element; the provider is enabled exactly when
        ' it starts automatically.
        settings.IsEnabled = settings.AutoStart
        settings.IsCollapsed = XmlFn.ReadSettingFromXml(el, "isCollapsed", False)
        ' When checkInterval is absent, the check runs every 60 seconds.
        settings.CheckInterval = XmlFn.ReadSettingFromXml(el, "checkInterval", TimeSpan.FromSeconds(60))
        settings.KeepDeletedRemoteItems = XmlFn.ReadSettingFromXml(el, "keepDeletedRemoteItems", True)
    End Sub

    ''' <summary>
    ''' Loads the MediaSync settings from XML. This allows us to support all SyncItemTypes
    ''' </summary>
    Private Sub ReadMediaSyncItems(el As XElement, ByRef settings As SyncProviderSettingsBase)
        Dim syncGroups = el.Elements("syncGroup")

        ' Existing items are cleared first, so reloading replaces the groups instead of appending
        ' to them.
        settings.MediaSyncItems.Clear()

        For Each syncGroup In syncGroups
            ' A missing itemType is treated as MediaRange. Any type not handled below leaves
            ' mediaSyncItem as Nothing and is dropped without notice.
            Dim itemType = XmlFn.ReadSettingFromXml(Of SyncItemTypesEnum)(syncGroup, "itemType", SyncItemTypesEnum.MediaRange)
            Dim mediaSyncItem As MediaSyncGroupBase = Nothing

            'have to specify a sub type - otherwise it fills with empty items
            Select Case itemType

                Case SyncItemTypesEnum.MediaRange
                    Dim mr = New MediaSyncGroupMediaRange()
                    ' The 5-second delay is assigned before reading, so anything ReadFromXElement
                    ' assigns takes precedence over it.
                    mr.NotificationDelay = TimeSpan.FromSeconds(5)
                    mr.ReadFromXElement(syncGroup)
                    mediaSyncItem = mr

                Case SyncItemTypesEnum.MediaType
                    Dim mt = New MediaSyncGroupMediaType()
                    mt.NotificationDelay = TimeSpan.FromSeconds(5)
                    mt.ReadFromXElement(syncGroup)
                    mediaSyncItem = mt
            End Select

            If mediaSyncItem IsNot Nothing Then
                settings.MediaSyncItems.Add(mediaSyncItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the specified profile
    ''' </summary>
    Public Async Function LoadProfileAsync(profileName As String, readNotifications As Boolean, silentMode As Boolean) As Task(Of Boolean)
        Const methodName As String = NameOf(LocalSyncSettings) & "::" & NameOf(LoadProfileAsync)
        DebugMessageEnter(methodName, $"ProfileName:{profileName}")

        'Default to Profile1 if it hasn't been set
        If String.IsNullOrWhiteSpace(profileName) Then profileName = "Profile1"

        'We're going to use the LocalFilesDirectory of MediaEngine to figure out where to put our settings file
        Dim directoryPath = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad6)

        'Then append the file name of what we'd like to call our settings file in this location
        Try
            'We want to make sure that the profile directory exists
            If Not Directory.Exists(directoryPath) Then
                DebugMessage("Creating " & directoryPath)
                Directory.CreateDirectory(directoryPath)
            End If
        Catch ex As Exception
            ' If the profile directory can't be created, the error is reported, shown only when
            ' silentMode is off, and loading stops.
            DebugMessageReportError(String.Format(My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, directoryPath), ex, silentMode)
            DebugMessageExit(methodName)
            Return False
        End Try

        ' The path is stored before the file is checked, so even when loading returns False for a
        ' missing file, a later SaveProfileAsync writes a new file at this path.
        _SettingsFileName = Path.Combine(directoryPath, "PlayoutLocalSyncSettings.xml")

        'If the current profile doesn't contain a settings file then we can't load in the profile
        If Not File.Exists(_SettingsFileName) Then
            DebugMessageExit(methodName, "no settings found")
            Return False
        End If

        Dim rootx As XDocument

        Try
            'Then load the profile into an XDocument object
            Using s As New FileStream(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                rootx = XDocument.Load(s)
            End Using
        Catch ex As Exception
            DebugMessageReportError(String.Format(My.Resources.GeneralResources.ReadingSettingsFromFilenameErrorText, _SettingsFileName), ex, silentMode)
            DebugMessageExit(methodName)
            Return False
        End Try

        'Check the validity of the xml
        If rootx Is Nothing Then
            DebugMessageExit(methodName, "Settings XML malformed")
            Return False
        End If

        'check for empty
        If rootx.Root.IsEmpty Then
            DebugMessageExit(methodName, "Settings are empty")
            Return False
        End If

        'Global Sync Settings
        MyriadDatabaseName = XmlFn.ReadSettingFromXml(rootx.Root, "initialDatabase", "")
        MinimiseToSystemTray = XmlFn.ReadSettingFromXml(rootx.Root, "minimiseToSystemTray", False)
        StartMinimised = XmlFn.ReadSettingFromXml(rootx.Root, "startMinimised", False)
        IsFirstRun = XmlFn.ReadSettingFromXml(rootx.Root, "isFirstRun", True)

        'Local Cache Settings
        Dim mediaSyncEl = (From e In rootx.Root.Elements(XName.Get("mediaSync")) Select e).FirstOrDefault
        Dim syncSettings As SyncProviderSettingsBase = Nothing
        Dim providerType As SyncProvidersEnum
        Dim foundT0Schema = False

        If mediaSyncEl IsNot Nothing Then
            syncSettings = New LocalCacheProviderSettings
            ReadLocalCacheSettings(mediaSyncEl, syncSettings)
            If mediaSyncEl.Element("syncItems") IsNot Nothing Then ReadMediaSyncItems(mediaSyncEl.Element("syncItems"), syncSettings)
            providerType = SyncProvidersEnum.LocalCache
            foundT0Schema = True
        Else
            providerType = XmlFn.ReadSettingFromXml(Of SyncProvidersEnum)(rootx.Root, "providerType", SyncProvidersEnum.LocalCache)

            ' Patch up legacy settings
            If providerType <> SyncProvidersEnum.LocalCache Then providerType = SyncProvidersEnum.LocalCache

            Select Case providerType
                Case SyncProvidersEnum.LocalCache
                    syncSettings = New LocalCacheProviderSettings
            End Select

            syncSettings.ReadFromXElement(rootx.Root)

        End If

        If readNotifications Then
            ' ----------------------------------------------------
            ' Notification Settings
            ' ----------------------------------------------------

            ' ----------------------------------------------------
            ' Get the list of all subscriptions, filtering those
            ' that are not playout related
            ' NB Get our notifications from the database

            ' ------------
            ' Load the existing Notifications
            ' ------------
            Dim subscriptionsResult = Await SyncAppContext.Current.SyncEngine.MyriadDatabase.NotificationManager.Storage.ReadSubscriptionsAsync(NotificationClassEnum.Playout, Nothing)

            ' When nothing comes back from the database, NotificationSubscriptions keeps whatever
            ' list it held before.
            If subscriptionsResult?.Result IsNot Nothing Then
                Dim existingSubscriptions = subscriptionsResult.Result
                _NotificationSubscriptionsRead = True

                ' ------------
                ' Add on missing Playout Subscriptions
                ' ------------
                For Each notificationType In [Enum].GetValues(GetType(NotificationTypeEnum))
                    Dim nt As NotificationTypeEnum = notificationType
                    ' Only look at "real" types
                    If nt <> NotificationTypeEnum.None Then
                        ' Only look at playout notifications
                        If Subscription.GetNotificationClassForType(nt) = NotificationClassEnum.Playout Then
                            ' Skip values at the class level
                            If nt Mod 1000 <> 0 Then
                                ' Each missing playout type gets one subscription with no
                                ' reference, so after loading every playout type appears at least
                                ' once.
                                If Not existingSubscriptions.Any(Function(s) s.NotificationType = nt) Then
                                    existingSubscriptions.Add(New Subscription() With {
                                        .NotificationType = nt,
                                        .NotificationReference = Nothing
                                    })
                                End If
                            End If
                        End If
                    End If
                Next

                ' ------------
                ' Filter to LS notifications
                ' ------------
                existingSubscriptions.RemoveAll(Function(s) Not s.NotificationClass = NotificationClassEnum.Playout)
                ' The list is sorted by channel, then by type, to keep the order stable. Assigning
                ' a new list raises PropertyChanged.
                Me.NotificationSubscriptions = (From s In existingSubscriptions
                                                Order By s.ChannelReference, s.NotificationType).ToList
            End If
        End If

        Select Case providerType
            Case SyncProvidersEnum.LocalCache
                Dim syncProvider As New LocalCacheProvider(SyncAppContext.Current)
                syncProvider.Settings = syncSettings
                Me.SyncProvider = syncProvider
        End Select

        ' ProfileName is only updated after a full load; the early False returns leave the old
        ' ProfileName in place, although _SettingsFileName may already point at the new profile.
        Me.ProfileName = profileName

        If foundT0Schema Then
            ' A settings file with the older mediaSync element is re-saved straight away under
            ' localCache, so the next load takes the other branch. The save result is ignored, and
            ' this method still returns True.
            Await SaveProfileAsync()
        End If

        DebugMessageExit(methodName)
        Return True
    End Function

    ''' <summary>
    ''' Writes the Xml configuration file to disk
    ''' </summary>
    ''' <returns>Boolean indicating whether the save was successful</returns>
    Public Async Function SaveProfileAsync() As Task(Of Boolean)

        'Need a filename and path
        If String.IsNullOrWhiteSpace(_SettingsFileName) Then Return False

        Const methodName As String = NameOf(LocalSyncSettings) & "::" & NameOf(SaveProfileAsync)
        DebugMessageEnter(methodName)

        'Get the settings file from disk if one exists
        Dim rootXmlFile As XDocument = Nothing
        Dim rootEl As XElement

        ' An existing file that can't be read is ignored here and replaced by a fresh document.
        If File.Exists(_SettingsFileName) Then
            Try
                Using s As New FileStream(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    rootXmlFile = XDocument.Load(s)
                End Using
            Catch ex As Exception

            End Try
        End If

        'Create a new doc & add the root element if we have no file from disk
        If rootXmlFile Is Nothing Then
            rootXmlFile = New XDocument()
            rootXmlFile.Add(New XElement(XName.Get("syncSettings"), ""))
        End If

        ' The existing root element is reused, so its name is kept; its children and attributes
        ' are cleared on the next line.
        rootEl = rootXmlFile.Root

        'Remove all existing entries for now
        rootEl.RemoveAll()

        ' Do our thing
        With rootEl
            ' With no SyncProvider the root is saved empty, which also drops the global settings
            ' from the file.
            If SyncProvider IsNot Nothing Then
                Dim syncProvider = Me.SyncProvider

                'Global Sync Settings
                .Add(XmlFn.ToXElement(MyriadDatabaseName, "initialDatabase"))
                .Add(XmlFn.ToXElement(syncProvider.ProviderType, "providerType"))
                .Add(XmlFn.ToXElement(MinimiseToSystemTray, "minimiseToSystemTray"))
                .Add(XmlFn.ToXElement(StartMinimised, "startMinimised"))
                .Add(XmlFn.ToXElement(IsFirstRun, "isFirstRun"))

                'Provider Settings
                Dim settingsEl As XElement = Nothing
                Select Case syncProvider.ProviderType
                    Case SyncProvidersEnum.LocalCache


                        'LocalCacheProviderSettings
                        Dim mediaSyncEl As New XElement(XName.Get("localCache"), "")
                        settingsEl = mediaSyncEl
                        .Add(settingsEl)
                End Select

                ' Provider settings are nested as a settings element inside the provider's
                ' container element.
                settingsEl.Add(syncProvider.Settings.ToXElement("settings"))
            End If
        End With

        'Attempt to save
        Dim success = True
        Try
            rootEl.Save(_SettingsFileName)
        Catch ex As Exception
            ' Save errors are always reported silently, whatever silentMode was used when loading.
            DebugMessageReportError(String.Format(My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex, True)
            success = False
        End Try

        ' Write out the notification subscriptions to the database, when they were read from it
        Dim notificationStorage = SyncAppContext.Current?.SyncEngine?.MyriadDatabase?.NotificationManager?.Storage
        ' Subscriptions are written even when the file save above failed; the returned value
        ' reflects only the file save.
        If notificationStorage IsNot Nothing AndAlso _NotificationSubscriptionsRead Then
            With notificationStorage
                For Each n In Me.NotificationSubscriptions
                    ' References are cleared on the in-memory subscriptions themselves, not on
                    ' copies, before they are written.
                    n.NotificationReference = Nothing
                Next
                Await .WriteSubscriptionsAsync(NotificationClassEnum.Playout, Me.NotificationSubscriptions.ToList, False)
            End With
            ' The manager's cache is reloaded from the database after the write, so it matches
            ' what was just stored.
            Await SyncAppContext.Current.SyncEngine.MyriadDatabase.NotificationManager.CheckUpdateNotificationCacheFromDbAsync(True, False)
        End If

        ' A Nothing message is logged on success, and "Failed" only when the file save threw.
        DebugMessageExit(methodName, If(success, Nothing, "Failed"))
        Return success
    End Function

#End Region

End Class
