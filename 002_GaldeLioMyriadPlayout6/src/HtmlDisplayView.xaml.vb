Imports GaldeLio.Common6
Imports GaldeLio.Com.Myriadnews.Myriad
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MyriadMedia
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared
Imports GaldeLio.MyriadPlayoutCore6
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Timers
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports Prism.Commands
Imports Telerik.Windows.Controls
Imports Timer = System.Timers.Timer

Partial Public Class HtmlDisplayView
    Implements INotifyPropertyChanged, IViewTileData, IViewTileDatabase, IViewTileStation, IViewTileNotification


#Region " INotifyPropertyChanged "

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged on the calling thread, so callers that change bound properties from a
    ''' timer thread must marshal first.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region " IViewTileDatabase "

    Public Property CurrentUser As MyriadUser Implements IViewTileDatabase.CurrentUser

    Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
    Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback

#End Region

#Region " IViewTileTemplate "

    Public ReadOnly Property HasRibbon As Boolean = False Implements IViewTileData.HasRibbon

    Public Property IsRibbonMinimised As Boolean Implements IViewTileData.IsRibbonMinimised

    Public ReadOnly Property TileTitle As String = MyriadPlayoutCore6.My.Resources.PlayoutStringResources.WebPageText Implements IViewTileData.TileTitle

    Public Property SharedSettings As SharedSettings Implements IViewTileData.SharedSettings

    Public ReadOnly Property MetricsWatcher As New ViewWatcher(Me) Implements IViewTileData.MetricsWatcher


    ''' <summary>
    ''' Disposes the browser on logout, because its profile folder is tied to the current user's
    ''' GUID and a later user must get a control built for their own folder.
    ''' </summary>
    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        ShutdownWebView2()
    End Sub
#End Region

#Region " IViewTileStation "

    ''' <summary>
    ''' Settles any station lock. A value of 0 or more forces StationId to that value, but only once
    ''' MyriadDatabase is set. Setting -1 removes the lock and leaves the internally held station id
    ''' in place, which the StationId getter then returns again.
    ''' </summary>
    Public Property LockToStationId As Integer Implements IViewTileStation.LockToStationId
        Get
            Return _LockToStationId
        End Get
        Set(Value As Integer)
            If Not _LockToStationId.Equals(Value) Then
                _LockToStationId = Value
                If _LockToStationId >= 0 And MyriadDatabase IsNot Nothing Then
                    StationId = _LockToStationId
                End If
                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
    End Property
    ''' <summary>
    ''' -1 means not locked to a station; any value of 0 or more counts as a lock.
    ''' </summary>
    Private _LockToStationId As Integer = -1

    ''' <summary>
    ''' The getter prefers the lock, so with a lock of 3 and an internal id of 7 it reports 3. The
    ''' setter replaces the incoming value with the lock only when a database is present. After a
    ''' change it reads AttributesStationId for the effective StationId, not for the raw value
    ''' passed in.
    ''' </summary>
    Public Property StationId As Integer Implements IViewTileStation.StationId
        Get
            If _LockToStationId >= 0 Then
                Return _LockToStationId
            Else
                Return _InternalStationId
            End If
        End Get
        Set(Value As Integer)
            If MyriadDatabase IsNot Nothing Then
                If _LockToStationId >= 0 Then
                    Value = _LockToStationId
                End If
            End If
            ' When the lock swaps a request for 7 into 3 and 3 is already held, nothing changes
            ' and no notification is raised.
            If Not _InternalStationId.Equals(Value) Then
                _InternalStationId = Value
                If MyriadDatabase IsNot Nothing Then
                    AttributesStationId = MyriadDatabase.GetStationAttributesId(StationId)
                End If

                NotifyPropertyChanged("StationId")
            End If
        End Set
    End Property
    Private _InternalStationId As Integer = -1

    Public Property AttributesStationId As Integer Implements IViewTileStation.AttributesStationId
        Get
            Return _AttributesStationId
        End Get
        Set(Value As Integer)
            If Not _AttributesStationId.Equals(Value) Then
                _AttributesStationId = Value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property
    Private _AttributesStationId As Integer

#End Region

#Region " IViewTileNotification "

    Public Event SendEventNotification As IViewTileNotification.SendEventNotificationEventHandler Implements IViewTileNotification.SendEventNotification

    Public ReadOnly Property EventSubscriber As New EventSubscriber Implements IViewTileNotification.EventSubscriber

#End Region

#Region "Html View"

    Public Class HtmlViewNavigationArgs
        Inherits EventArgs

        Public Sub New(url As String)
            Dim url1 As New Uri(url)
            Me.Url = url1.Host + url1.AbsolutePath
            Me.Query = url1.Query
            Me.Parameters = HttpUtility.ParseQueryString(url1.Query)
        End Sub

        Public Property Url As String
        Public Property Query As String
        Public Property Parameters As System.Collections.Specialized.NameValueCollection
        ''' <summary>
        ''' Set by an OnNavigationStarting handler to stop this view acting on the link itself. The
        ''' browser navigation is cancelled either way.
        ''' </summary>
        Public Property Cancel As Boolean
    End Class

    ''' <summary>
    ''' Raised only for myriad: scheme links, before the view decides whether to act on them.
    ''' </summary>
    Public Event OnNavigationStarting(sender As Object, e As HtmlViewNavigationArgs)

#End Region

    Public Sub StartTile() Implements IViewTile.StartTile


        ' Starts browser creation without awaiting it. The call returns at once when the control
        ' has already loaded, so a restart keeps the existing page.
        Call EnsureWebView2Async()

        If _AutoRefreshTimer Is Nothing Then _AutoRefreshTimer = New Timers.Timer() With {.AutoReset = True}
        ' Stops the timer before applying the interval, so each start or restart begins a full new
        ' countdown; with the default of 60 seconds the interval is 60000 ms.
        _AutoRefreshTimer.Stop()


        ' A zero or negative interval leaves the timer stopped, which turns auto-refresh off.
        If _AutoRefreshInterval > TimeSpan.Zero Then
            _AutoRefreshTimer.Interval = _AutoRefreshInterval.TotalMilliseconds
            _AutoRefreshTimer.Start()
        Else
            _AutoRefreshTimer.Stop()
        End If

        MetricsWatcher.AutoSendCountersOnTimer = True
        MetricsWatcher.TimerEnabled = True

    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        Call StartTile()
    End Sub

    Public Sub StopTile(unloading As Boolean) Implements IViewTile.StopTile
        ' The browser survives a plain stop so a restart can reuse it. Only unloading disposes it.
        _AutoRefreshTimer?.Stop()
        If unloading Then
            Call ShutdownWebView2()
        End If
        MetricsWatcher.TimerEnabled = False
    End Sub


    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml

        ' Without settings XML, only the URL is reset to a blank page; every other setting keeps
        ' its current value.
        If x Is Nothing Then

            InitialUrl = "about:blank"

        Else


            ' Each setting falls back to its current value when its element is absent. Settings go
            ' through the public properties so their side effects run, for example the refresh
            ' interval reaching an existing timer.
            LockToStationId = XmlFn.ReadSettingFromXml(Of Integer)(x, "lockToStationId", Me.LockToStationId)
            InitialUrl = XmlFn.ReadXmlValue(x, "initialUrl", Me.InitialUrl)
            AutoRefreshInterval = XmlFn.ReadXmlValue(Of TimeSpan)(x, "autoRefreshInterval", _AutoRefreshInterval)
            LockToInitialUrl = XmlFn.ReadXmlValue(Of Boolean)(x, "lockToInitialUrl", _LockToInitialUrl)
            ShowStatusBar = XmlFn.ReadXmlValue(Of Boolean)(x, "showStatusBar", _ShowStatusBar)
            ShowHomeButton = XmlFn.ReadXmlValue(Of Boolean)(x, "showHomeButton", _ShowHomeButton)

        End If

        Return True

    End Function

    Public Function GetXml() As XElement Implements IViewTile.GetXml


        ' Element names here must match those SetXml reads, or a saved layout will reload with
        ' defaults.
        Dim XElement As New XElement("htmlDisplayViewSettings")
        XElement.Add(XmlFn.ToXElement(LockToStationId, "lockToStationId"))
        ' The URL goes in a CDATA section so query characters such as & and < need no escaping.
        XElement.Add(XmlFn.ToXElementCData(_InitialUrl, "initialUrl"))

        XElement.Add(XmlFn.ToXElement(_AutoRefreshInterval, "autoRefreshInterval"))

        XElement.Add(XmlFn.ToXElement(_LockToInitialUrl, "lockToInitialUrl"))
        XElement.Add(XmlFn.ToXElement(_ShowStatusBar, "showStatusBar"))
        XElement.Add(XmlFn.ToXElement(_ShowHomeButton, "showHomeButton"))


        Return XElement

    End Function


#Region "Module Configuration"

    <ViewTileLayoutSetting>
    Public Property LockToInitialUrl As Boolean

        Get
            Return _LockToInitialUrl
        End Get
        Set(value As Boolean)
            If Not _LockToInitialUrl.Equals(value) Then
                _LockToInitialUrl = value
                NotifyPropertyChanged("LockToInitialUrl")

            End If
        End Set
    End Property

    Private _LockToInitialUrl As Boolean

    <ViewTileLayoutSetting>
    Public Property InitialUrl As String
        Get
            Return _InitialUrl
        End Get
        Set

            If _InitialUrl Is Nothing OrElse Not _InitialUrl.Equals(Value) Then
                _InitialUrl = Value
                NotifyPropertyChanged("InitialUrl")
            End If
        End Set
    End Property

    Private _InitialUrl As String

    <ViewTileLayoutSetting>
    Public Property AutoRefreshInterval As TimeSpan
        Get
            Return _AutoRefreshInterval
        End Get
        Set

            If Not _AutoRefreshInterval.Equals(Value) Then
                _AutoRefreshInterval = Value

                ' A new positive interval is applied to the timer but does not start it. A zero or
                ' negative one stops it. Either way StartTile decides afresh on the next start.
                If _AutoRefreshTimer IsNot Nothing Then

                    If Value > TimeSpan.Zero Then
                        _AutoRefreshTimer.Interval = _AutoRefreshInterval.TotalMilliseconds

                    Else
                        _AutoRefreshTimer.Stop()
                    End If
                End If

                NotifyPropertyChanged("AutoRefreshInterval")
            End If
        End Set

    End Property

    ''' <summary>
    ''' Refresh period used by the timer; defaults to 60 seconds until the layout XML supplies
    ''' another.
    ''' </summary>
    Private _AutoRefreshInterval As TimeSpan = TimeSpan.FromSeconds(60)


    <ViewTileLayoutSetting>
    Public Property ShowHomeButton As Boolean
        Get
            Return _ShowHomeButton
        End Get
        Set(value As Boolean)

            If Not _ShowHomeButton.Equals(value) Then
                _ShowHomeButton = value
                NotifyPropertyChanged("ShowHomeButton")
            End If
        End Set
    End Property

    Private _ShowHomeButton As Boolean

    <ViewTileLayoutSetting>
    Public Property ShowStatusBar As Boolean
        Get
            Return _ShowStatusBar
        End Get
        Set(value As Boolean)

            If Not _ShowStatusBar.Equals(value) Then
                _ShowStatusBar = value
                NotifyPropertyChanged("ShowStatusBar")
            End If
        End Set
    End Property

    Private _ShowStatusBar As Boolean

    Public Property LastUpdatedInformation As String
        Get
            Return _LastUpdatedInformation
        End Get
        Set
            If _LastUpdatedInformation Is Nothing OrElse Not _LastUpdatedInformation.Equals(Value) Then
                _LastUpdatedInformation = Value
                NotifyPropertyChanged(NameOf(LastUpdatedInformation))
            End If
        End Set
    End Property

    Private _LastUpdatedInformation As String = ""

#End Region

#Region " HomePageCommand "

    ''' <summary>
    ''' Always enabled. It reloads InitialUrl, whether or not LockToInitialUrl is set.
    ''' </summary>
    Public ReadOnly Property HomePageCommand As New DelegateCommand(AddressOf ExecuteHomePage, AddressOf CanExecuteHomePage)


    Private Function CanExecuteHomePage() As Boolean
        Return True
    End Function

    Private Sub ExecuteHomePage()
        Call NavigateToInitialUrl()
    End Sub

#End Region

#Region "WebView2"

    Private Sub NavigateToInitialUrl()

        Try
            ' VB string comparison treats Nothing as empty, so an unset or empty InitialUrl skips
            ' navigation. Before the browser has loaded nothing happens either, but the status
            ' text is still stamped.
            If _didWebView2Load AndAlso InitialUrl > "" Then
                _WebView2Control.CoreWebView2.Navigate(InitialUrl)
            End If
            LastUpdatedInformation = "Last updated " & DateTime.Now.ToString
        Catch ex As Exception
            ' Failures are shown in the status text with the time instead of being thrown to the
            ' timer or command.
            LastUpdatedInformation = DateTime.Now.ToString & " - " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Created here, so StartTile usually finds an existing timer. AutoReset is only set when
    ''' StartTile has to create one.
    ''' </summary>
    Private WithEvents _AutoRefreshTimer As New Timer

    ''' <summary>
    ''' System.Timers raises Elapsed on a pool thread, and WebView2 must be used on the UI thread,
    ''' so the refresh is sent through DispatchService.Invoke.
    ''' </summary>
    Private Sub _AutoRefreshTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _AutoRefreshTimer.Elapsed

        DispatchService.Invoke(Sub()
                                   Call NavigateToInitialUrl()
                               End Sub)

    End Sub


#End Region

    Private WithEvents _WebView2Control As Microsoft.Web.WebView2.Wpf.WebView2

    ''' <summary>
    ''' Clearing the flag lets the next EnsureWebView2Async build a fresh control instead of
    ''' returning early.
    ''' </summary>
    Private Sub ShutdownWebView2()
        _WebView2Control?.Dispose()
        MainGrid.Children.Remove(_WebView2Control)
        _WebView2Control = Nothing
        _didWebView2Load = False
    End Sub



    ''' <summary>
    ''' Builds a string like "Product/Version (Windows NT &lt;OS version string&gt;; x64; en-GB)".
    ''' The x64/x86 part reflects the operating system, not the running process.
    ''' </summary>
    Public Function CreateUserAgent() As String

        Dim appName As String = GetApplicationProductName()
        Dim version As String = GetApplicationVersionString()
        Dim winversion As String = Environment.OSVersion.VersionString
        Dim is64 As Boolean = Environment.Is64BitOperatingSystem
        Dim culture As String = System.Globalization.CultureInfo.CurrentCulture.Name

        Dim bits As String = If(is64, "x64", "x86")

        Dim ua As New StringBuilder
        ua.AppendFormat("{0}/{1} ", appName, version)
        ua.AppendFormat("(Windows NT {0}; {1}; {2})", winversion, bits, culture)

        Return ua.ToString

    End Function

    ''' <summary>
    ''' Set true only after the core reports successful initialisation. Navigation and the early
    ''' return in EnsureWebView2Async depend on it.
    ''' </summary>
    Private _didWebView2Load As Boolean

    Public Async Function EnsureWebView2Async() As Task

        If _didWebView2Load Then Return
        ' A control that exists but never finished loading is torn down so a new attempt starts
        ' clean.
        If _WebView2Control IsNot Nothing Then ShutdownWebView2()

        Try
            _WebView2Control = New Microsoft.Web.WebView2.Wpf.WebView2
        Catch ex As Exception
            OnWebView2LoadFailed(ex)
            Return
        End Try

        _WebView2Control.DefaultBackgroundColor = System.Drawing.Color.FromArgb(HelperWpf.ToArgb(Office2019Palette.Palette.MainBackgroundColor))
        ' The control is created in code and placed in row 2 of MainGrid, so it must be added
        ' before initialisation.
        Grid.SetRow(_WebView2Control, 2)
        MainGrid.Children.Add(_WebView2Control)

        Try
            ' Each user gets their own profile folder under the temp path, so cookies and cache
            ' are not shared between users. A missing CurrentUser throws here and is reported as a
            ' load failure.
            Dim userDataFolder As String = Path.Combine(Path.GetTempPath(), String.Format("BRHtmlView-{0}", CurrentUser.GUID))
            ' CreationProperties must be set before the core is created. BeginInit and EndInit
            ' wrap the change so it takes effect before EnsureCoreWebView2Async runs.
            _WebView2Control.BeginInit()
            _WebView2Control.CreationProperties = New CoreWebView2CreationProperties With {.IsInPrivateModeEnabled = False, .UserDataFolder = userDataFolder}
            _WebView2Control.EndInit()

            ' Completion is also reported through CoreWebView2InitializationCompleted, and that
            ' handler, not this method, marks the control as loaded and performs the first
            ' navigation.
            Await _WebView2Control.EnsureCoreWebView2Async(Nothing)

            Try
                ' A user agent that cannot be set leaves the default one in place rather than
                ' failing the load.
                _WebView2Control.CoreWebView2.Settings.UserAgent = CreateUserAgent()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            OnWebView2LoadFailed(ex)
        End Try

    End Function

    Private Async Function OnWebView2LoadedAsync() As Task

        ' Awaits an already completed task only so the method keeps its async signature;
        ' everything after it runs synchronously.
        Await Task.CompletedTask

        _didWebView2Load = True

        ' Turns off the browser's menus, dialogs, shortcut keys, developer tools, zoom, host
        ' objects and password saving, while leaving page scripts on so pages can still raise
        ' myriad: links.
        With _WebView2Control.CoreWebView2.Settings
            .AreDefaultContextMenusEnabled = False
            .AreDefaultScriptDialogsEnabled = False
            .AreBrowserAcceleratorKeysEnabled = False
            .AreDevToolsEnabled = False
            .IsZoomControlEnabled = False
            .AreHostObjectsAllowed = False
            .IsPasswordAutosaveEnabled = False
            .IsScriptEnabled = True
        End With

        NavigateToInitialUrl()

    End Function

    ''' <summary>
    ''' Async Sub is used because this is an event handler. Errors from the core come in the event
    ''' args rather than as exceptions.
    ''' </summary>
    Private Async Sub WebView2Control_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs) Handles _WebView2Control.CoreWebView2InitializationCompleted

        Dim ex As Exception = e.InitializationException
        If ex IsNot Nothing Then
            OnWebView2LoadFailed(ex)
        Else
            Await OnWebView2LoadedAsync()
        End If

    End Sub

    Private Sub OnWebView2LoadFailed(ex As Exception)

        AppendException2(ex)
        ' Leaves the control in place but marked as not loaded, so the next StartTile tears it
        ' down and tries again.
        _didWebView2Load = False

    End Sub


    Private Sub _WebView2Control_NavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs) Handles _WebView2Control.NavigationStarting

        EnterMethod2(, "Url: " & If(e.Uri, ""))
        ' Empty URIs are let through unchanged.
        If String.IsNullOrWhiteSpace(e.Uri) Then
            ExitMethod2(, "Url is empty")
            Exit Sub
        End If

        Try

            ' Cancel navigation if we are using a myriad:// scheme and handle it within our code,
            ' when the page that asks is on the site of the view's initial url

            Dim mUri = New Uri(e.Uri)
            If mUri.Scheme.Equals("myriad", StringComparison.InvariantCultureIgnoreCase) Then

                Dim args As New HtmlViewNavigationArgs(e.Uri)

                RaiseEvent OnNavigationStarting(Me, args)

                ' myriad: links never load in the browser, whether or not any action follows.
                e.Cancel = True

                ' The view acts only when no handler cancelled, a database is available, and the
                ' current page shares scheme, host and port with InitialUrl. Links from any other
                ' site are dropped silently.
                If Not args.Cancel AndAlso MyriadDatabase IsNot Nothing AndAlso New Uri(_WebView2Control.CoreWebView2.Source).GetLeftPart(UriPartial.Authority).
                        Equals(New Uri(InitialUrl).GetLeftPart(UriPartial.Authority), StringComparison.InvariantCultureIgnoreCase) Then
                    If args.Url.StartsWith("Players/", StringComparison.InvariantCultureIgnoreCase) Then
                        Call ProcessPlayersAppLink(args)
                    ElseIf args.Url.StartsWith("Media/", StringComparison.InvariantCultureIgnoreCase) Then
                        ' Any other myriad: path is cancelled and ignored.
                        Call ProcessMediaAppLinkAsync(args)
                    End If
                End If

            ElseIf Not e.Uri.Equals(InitialUrl, StringComparison.InvariantCultureIgnoreCase) AndAlso LockToInitialUrl Then
                e.Cancel = True
            End If
        Catch ex As Exception
            ' A malformed URI or InitialUrl lands here, so the navigation may go ahead unless
            ' Cancel was already set.
            AppendException2(ex)
        End Try
        ExitMethod2()

    End Sub

    ''' <summary>
    ''' Handles four routes: PlayMediaItem, CueMediaItem, PlayFile and CueFile. Each one bumps its
    ''' own metrics counter; any other Players/ path is ignored.
    ''' </summary>
    Private Sub ProcessPlayersAppLink(args As HtmlViewNavigationArgs)

        If args.Url.Equals("Players/PlayMediaItem", StringComparison.InvariantCultureIgnoreCase) Then
            _MetricsWatcher.IncrementCounterValue("appLinkCount", "Players-PlayMediaItem")

            'This is probably a horrible way to do it, but I only need to read the minimum to 
            ' start the media
            Dim item = MyriadDatabase.Media.ReadItem(Val(args.Parameters("mediaid")), True)
            If item IsNot Nothing Then
                Dim quickPlayParams As New QuickPlayParams(item, QuickPlayMediaModeEnum.PlayNormal, PlayMediaSourceEnum.UnknownIgnored, item.ItemType)
                quickPlayParams.ForcePlayerIndex = Val(args.Parameters("forceplayerindex"))
                ' Not awaited. When AppCallback is Nothing the request is simply dropped.
                Call AppCallback?.QuickPlayMediaItemAsync(Me, quickPlayParams, False)
            End If

        ElseIf args.Url.Equals("Players/CueMediaItem", StringComparison.InvariantCultureIgnoreCase) Then
            _MetricsWatcher.IncrementCounterValue("appLinkCount", "Players-CueMediaItem")

            'This is probably a horrible way to do it, but I only need to read the minimum to 
            ' start the media
            Dim item = MyriadDatabase.Media.ReadItem(Val(args.Parameters("mediaid")), True)
            If item IsNot Nothing Then
                Dim quickPlayParams As New QuickPlayParams(item, QuickPlayMediaModeEnum.PlayNormal, PlayMediaSourceEnum.UnknownIgnored, item.ItemType)
                quickPlayParams.ForcePlayerIndex = Val(args.Parameters("forceplayerindex"))
                Call AppCallback?.QuickCueMediaItemAsync(Me, quickPlayParams, False)
            End If
        ElseIf args.Url.Equals("Players/PlayFile", StringComparison.InvariantCultureIgnoreCase) OrElse args.Url.Equals("Players/CueFile", StringComparison.InvariantCultureIgnoreCase) Then

            ' PlayFile and CueFile share one path; only the counter and the final call differ.
            Dim isCue As Boolean = args.Url.Equals("Players/CueFile", StringComparison.InvariantCultureIgnoreCase)
            If isCue Then
                _MetricsWatcher.IncrementCounterValue("appLinkCount", "Players-CueFile")
            Else
                _MetricsWatcher.IncrementCounterValue("appLinkCount", "Players-PlayFile")
            End If

            Dim item = GetMediaItemFromFile(args)
            If item IsNot Nothing Then
                Dim quickPlayParams As New QuickPlayParams(item, QuickPlayMediaModeEnum.PlayNormal, PlayMediaSourceEnum.UnknownIgnored, item.ItemType)
                quickPlayParams.ForcePlayerIndex = Val(args.Parameters("forceplayerindex"))

                If isCue Then
                    Call AppCallback?.QuickCueMediaItemAsync(Me, quickPlayParams, False)
                Else
                    Call AppCallback?.QuickPlayMediaItemAsync(Me, quickPlayParams, False)
                End If

            End If


        End If


    End Sub


    ''' <summary>
    ''' Builds a media item from a local file named in the link's filename parameter. It returns
    ''' Nothing after warning the user when the file is missing or its timing cannot be read.
    ''' </summary>
    Private Function GetMediaItemFromFile(args As HtmlViewNavigationArgs) As MediaItem

        Dim filename As String = args.Parameters("filename")


        If Not CheckFileExists(filename) Then
            MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.File0CouldNotBeFoundToImportText, filename),
                                GetApplicationTitle(),
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)

            Return Nothing

        End If

        ' itemtype is optional. Enum parsing accepts a member name or a number, and an unparseable
        ' value keeps the type read from the file.
        Dim itemtypestring As String = args.Parameters("itemtype")
        Dim itemtype As MediaItemTypes? = Nothing

        If itemtypestring > "" Then
            Dim mitemType As MediaItemTypes
            If MediaItemTypes.TryParse(itemtypestring, mitemType) Then
                itemtype = mitemType
            End If
        End If


        Dim newmediaitem As New MediaItem
        ' The file is read first, so the title, artist and item type applied afterwards override
        ' what came from the file.
        Dim x = newmediaitem.ReadFromFile(filename, True, False)

        If x = MediaItem.ReadFromFileResultEnum.NoMatch Then
            MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.BasicTimingInformationCouldNotBeReadFromFile0SoCannotBePlayedText, filename),
                                GetApplicationTitle(),
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
            Return Nothing
        End If

        ' An artist parameter is used only together with a title. Without a title, both title and
        ' artists come from the file name, split in the order the database's import setting gives.
        If args.Parameters("title") > "" Then

            newmediaitem.ItemTitle = args.Parameters("title")

            If args.Parameters("artist") > "" Then
                newmediaitem.Artists.Clear()
                newmediaitem.AddArtist(0, args.Parameters("artist"))
            End If
        Else
            newmediaitem.SetTitleAndArtistsFromFilename(filename, MyriadDatabase.DatabaseSettings.Media.ImportSplitFilenameTitleFirst)
        End If

        newmediaitem.MediaId = -4
        ' Only the file name is kept here, without its directory.
        newmediaitem.ExternalReference = Path.GetFileName(filename)

        If itemtype.HasValue Then
            newmediaitem.ItemType = itemtype.Value
        End If

        Return newmediaitem


    End Function

End Class
