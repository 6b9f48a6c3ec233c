' Holds the state behind a WPF setup window that steps the user through a list of wizard pages,
' for either the scheduling or the playout application. The constructor stores the licence
' arguments, picks the window title, reads any older-version data location from the registry,
' builds the pages, makes the Entry page current and calls OnEnteredPageAsync for a forward move
' onto it. Every property reports changes through NotifyPropertyChanged so that bound XAML
' refreshes, and setting CurrentPage also updates PageListIsVisible. The local drive list is built
' lazily on first read, and that first read picks the largest fixed drive and derives DataLocation
' from it. A registry value read afterwards can then replace that location.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Drive
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.FileSystem
Imports GaldeLio.MyriadDatabaseCore6.FileSystem.HC
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.SmoothStream6
Imports NetSparkle
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Interop
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Navigation
Imports Prism.Commands

Partial Class SetupWizard
       Inherits System.Windows.Window
	Implements INotifyPropertyChanged

#Region "Events"
       Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
       ''' <summary>
       ''' Raises PropertyChanged with this window as sender. Every setter passes its property name
       ''' as a string literal, so a renamed property must have its literal changed too, or bindings
       ''' stop refreshing.
       ''' </summary>
       Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
           RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
       End Sub
#End Region

#Region "Variables"
	''' <summary>
	''' Field initializers run after the base Window constructor but before the rest of New, so the
	''' watcher receives this window before InitializeComponent has loaded the XAML.
	''' </summary>
	Private ReadOnly _WindowMetrics As New WindowWatcher(Me)

	Private _SetupComplete As Boolean

	Private _MyriadDatabase As MyriadDatabase

	Private _DirectoryDatabase As DirectoryDatabase

	Private _SetupDuration As TimeSpan
#End Region

#Region "Buttons"

#End Region

#Region "Constructor & Overrides"
       ''' <summary>
       ''' The order matters: the licence fields are ReadOnly and can only be assigned here, and the
       ''' older-version settings are read before the pages are built and the first page is entered.
       ''' </summary>
       Public Sub New(isMyriadSchedule As Boolean, licenseParams As String, licenseAppId As Integer)
           InitializeComponent()

           _LicenseParams = licenseParams
           _LicenseAppId = licenseAppId

           IsCurrentAppMyriadSchedule = isMyriadSchedule
           ' Only the title resource differs between the two application modes at this point.
           If IsCurrentAppMyriadSchedule Then
               Title = MyriadDatabaseCore6.My.Resources.SetupWizardResources.MyriadScheduleSetupWizardText
           Else
               Title = MyriadDatabaseCore6.My.Resources.SetupWizardResources.MyriadPlayoutSetupWizardText
           End If

           GetHasMyriadv4Settings()

           CreatePages()
           ' If no page has type Entry, FirstOrDefault returns Nothing. The CurrentPage setter
           ' then stores Nothing and raises a notification, but it leaves PageListIsVisible
           ' unchanged.
           CurrentPage = Pages.Where(Function(p) p.PageType = SetupWizardPageEnum.Entry).FirstOrDefault
           Dim startNavArgs As New WizardNavigationArgs With {
                   .DestinationPage = SetupWizardPageEnum.Entry,
                   .IsForward = True
               }
           ' The returned task is not awaited, so the constructor finishes before any asynchronous
           ' work started by this call completes.
           OnEnteredPageAsync(startNavArgs)
       End Sub
#End Region

#Region "Properties"

#Region "Page List"
       ''' <summary>
       ''' Indicates whether the PageList should be visible for the specific page
       ''' </summary>
       Private _PageListIsVisible As Boolean

       ''' <summary>
       ''' Bound by the view. CurrentPage keeps it False on the Entry page and True on every other
       ''' page.
       ''' </summary>
       Public Property PageListIsVisible As Boolean
           Get
               Return _PageListIsVisible
           End Get
           Set(value As Boolean)
               If Not _PageListIsVisible.Equals(value) Then
                   _PageListIsVisible = value
                   NotifyPropertyChanged("PageListIsVisible")
               End If
           End Set
       End Property

       ''' <summary>
       ''' Collection of all the pages that exist and will be displayed on the setup screen
       ''' </summary>
       Private _Pages As List(Of SetupWizardPage)

       Public Property Pages As List(Of SetupWizardPage)
           Get
               Return _Pages
           End Get
           Set(value As List(Of SetupWizardPage))
               ' While the backing field is Nothing, any assignment is stored and notified,
               ' including an assignment of Nothing. After that, Equals decides whether the new
               ' list counts as a change.
               If _Pages Is Nothing OrElse Not _Pages.Equals(value) Then
                   _Pages = value
                   NotifyPropertyChanged("Pages")
               End If
           End Set
       End Property

       ''' <summary>
       ''' The current page that is being displayed
       ''' </summary>
       Private _CurrentPage As SetupWizardPage

       Public Property CurrentPage As SetupWizardPage
           Get
               Return _CurrentPage
           End Get
           Set(value As SetupWizardPage)
               ' The Nothing check means the first assignment always notifies. Later assignments
               ' notify only when Equals reports a different page.
               If _CurrentPage Is Nothing OrElse Not _CurrentPage.Equals(value) Then
                   Dim previousPage = _CurrentPage
                   _CurrentPage = value
                   NotifyPropertyChanged("CurrentPage")
                   ' The page list is hidden only on the Entry page. For example, moving from
                   ' Entry to any other page type sets PageListIsVisible to True, and a Nothing
                   ' page leaves it as it was.
                   If _CurrentPage IsNot Nothing Then
                       PageListIsVisible = _CurrentPage.PageType <> SetupWizardPageEnum.Entry
                   End If
               End If
           End Set
       End Property
#End Region

#Region "Licensing"
       Private _HasLicense As Boolean

       Public Property HasLicense As Boolean
           Get
               Return _HasLicense
           End Get
           Set(value As Boolean)
               ' Like the other Boolean properties, this setter raises PropertyChanged only when
               ' the value really changes, so assigning the same value again does not trigger
               ' binding updates.
               If Not _HasLicense.Equals(value) Then
                   _HasLicense = value
                   NotifyPropertyChanged("HasLicense")
               End If
           End Set
       End Property

#End Region

#Region "Database"
       Private _IsNewDatabase As Boolean

       Public Property IsNewDatabase As Boolean
           Get
               Return _IsNewDatabase
           End Get
           Set(value As Boolean)
               If Not _IsNewDatabase.Equals(value) Then
                   _IsNewDatabase = value
                   NotifyPropertyChanged("IsNewDatabase")
               End If
           End Set
       End Property

#End Region

#Region "Application"
       Private _IsCurrentAppMyriadSchedule As Boolean

       Public Property IsCurrentAppMyriadSchedule As Boolean
           Get
               Return _IsCurrentAppMyriadSchedule
           End Get
           Set(value As Boolean)
               If Not _IsCurrentAppMyriadSchedule.Equals(value) Then
                   _IsCurrentAppMyriadSchedule = value
                   NotifyPropertyChanged("IsCurrentAppMyriadSchedule")
               End If
           End Set
       End Property

       Private _IsScheduleProMode As Boolean

       ''' <summary>
       ''' The setter is private, so only code in this class can change the mode. Bindings can read
       ''' the value but cannot write it.
       ''' </summary>
       Public Property IsScheduleProMode As Boolean
           Get
               Return _IsScheduleProMode
           End Get
           Private Set(value As Boolean)
               If Not _IsScheduleProMode.Equals(value) Then
                   _IsScheduleProMode = value
                   NotifyPropertyChanged("IsScheduleProMode")
               End If
           End Set
       End Property

       Private _StationEnablerCodeInfo As StationEnablerCodeInfo

       Public Property StationEnablerCodeInfo As StationEnablerCodeInfo
           Get
               Return _StationEnablerCodeInfo
           End Get
           Private Set(value As StationEnablerCodeInfo)
               ' This setter follows the same Nothing-or-Equals rule as CurrentPage, so its first
               ' assignment always notifies.
               If _StationEnablerCodeInfo Is Nothing OrElse Not _StationEnablerCodeInfo.Equals(value) Then
                   _StationEnablerCodeInfo = value
                   NotifyPropertyChanged("StationEnablerCodeInfo")
               End If
           End Set
       End Property

       ''' <summary>
       ''' The value is fetched from the application object on every read and is never cached here,
       ''' and this property raises no change notification of its own.
       ''' </summary>
       Public ReadOnly Property AllowedFeatures As Application.AllowedFeaturesClass
           Get
               Return My.MyWpfExtension.Application.AllowedFeatures
           End Get
       End Property

#Region "Guess whether User is upgrading from MV44"
       Private _HasMyriadv4Settings As Boolean

       Public Property HasMyriadv4Settings As Boolean
           Get
               Return _HasMyriadv4Settings
           End Get
           Private Set(value As Boolean)
               If Not _HasMyriadv4Settings.Equals(value) Then
                   _HasMyriadv4Settings = value
                   NotifyPropertyChanged("HasMyriadv4Settings")
               End If
           End Set
       End Property

       ''' <summary>
       ''' Does nothing when Application.ProfileName is empty. When KeyExists returns zero or more,
       ''' the method also returns early, leaving DataLocation and HasMyriadv4Settings untouched.
       ''' </summary>
       Private Sub GetHasMyriadv4Settings()
           If Application.ProfileName <> "" Then
               Dim keyPath As String = "SOFTWARE\PrinoVik\Myriad v3\Profiles\" & Application.ProfileName & "\FileLocations"
               If BRRegistry.KeyExists(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, keyPath) >= 0 Then
                   Return
               End If

               ' Reading AvailableLocalDrives here runs its one-time default, which picks the
               ' largest drive and sets DataLocation through SelectedLocalDrive. Doing this first
               ' means a non-empty registry value written on the next lines overrides that default. If
               ' the order were reversed, the first later read of the drive list would replace
               ' the older-version location.
               Dim locations = AvailableLocalDrives
               Dim v4DataLocation As String
               v4DataLocation = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, keyPath, "Data", "")
               ' A non-empty string compares greater than "", so this test means "a value was
               ' found". For example, a stored value of D:\Data replaces the drive-based default,
               ' and a missing value (read as "") keeps it.
               If v4DataLocation > "" Then DataLocation = v4DataLocation
               ' True only when the registry supplied a non-empty data location. In every other
               ' case it stays False.
               HasMyriadv4Settings = (v4DataLocation > "")
           End If
       End Sub
#End Region

#End Region

#Region "Quick Setup: locations"
       Private _AvailableLocalDrives As List(Of DriveInformation)

       ''' <summary>
       ''' Built once and cached. Because an empty list is still not Nothing, a computer with no
       ''' usable fixed drive does not repeat the scan on later reads.
       ''' </summary>
       Public ReadOnly Property AvailableLocalDrives As List(Of DriveInformation)
           Get
               If _AvailableLocalDrives Is Nothing Then
                   Dim allDrives As DriveInfo() = DriveInfo.GetDrives()
                   Dim b = (From d As DriveInfo In allDrives
                            Where d.DriveType = DriveType.Fixed
                            Select New DriveInformation With {
                                .DriveInfo = d
                            }).ToList()

                   ' The loop walks a copy of the list, so removing items from b does not
                   ' invalidate the enumeration in progress.
                   For Each item In b.ToList()
                       Try
                           ' Reading TotalSize throws for a drive that cannot report its size. Any
                           ' exception removes that drive, so the later ordering by size only sees
                           ' drives that answered once.
                           Dim total = item.DriveInfo.TotalSize
                       Catch ex As Exception
                           b.Remove(item)
                       End Try
                   Next

                   _AvailableLocalDrives = b

                   ' Picks the drive with the most total space. For example, with C: at 250 GB and
                   ' D: at 1 TB, D: is flagged IsLargest and becomes SelectedLocalDrive.
                   Dim largestDrive As DriveInformation = _AvailableLocalDrives.OrderByDescending(Function(d) d.DriveInfo.TotalSize).FirstOrDefault()
                   If largestDrive IsNot Nothing Then largestDrive.IsLargest = True
                   ' Assigning through the property, not the field, is what derives DataLocation.
                   ' If the list is empty, Nothing is stored and DataLocation keeps its earlier
                   ' value.
                   SelectedLocalDrive = largestDrive
               End If

               Return _AvailableLocalDrives
           End Get
       End Property

       Private _SelectedLocalDrive As DriveInformation

       Public Property SelectedLocalDrive As DriveInformation
           Get
               Return _SelectedLocalDrive
           End Get
           Set(value As DriveInformation)
               ' Like the other reference-typed properties, the first assignment always goes
               ' through, even when the value is Nothing.
               If _SelectedLocalDrive Is Nothing OrElse Not _SelectedLocalDrive.Equals(value) Then
                   _SelectedLocalDrive = value
                   If _SelectedLocalDrive IsNot Nothing Then
                       ' The root of the drive is combined with two folder names. For example, a
                       ' drive named C:\ gives C:\Myriad\Data. Each new selection overwrites any
                       ' DataLocation set earlier, including one from the registry.
                       DataLocation = Path.Combine(_SelectedLocalDrive.DriveInfo.Name, "Myriad", "Data")
                   End If
                   NotifyPropertyChanged("SelectedLocalDrive")
               End If
           End Set
       End Property
#End Region

#Region "Is user okay with using Metrics"
       Private _IsMetricsEnabled As Boolean

       Public Property IsMetricsEnabled As Boolean
           Get
               Return _IsMetricsEnabled
           End Get
           Set(value As Boolean)
               If Not _IsMetricsEnabled.Equals(value) Then
                   _IsMetricsEnabled = value
                   NotifyPropertyChanged("IsMetricsEnabled")
               End If
           End Set
       End Property

#End Region

#Region "Quick Setup: Use manual (not network) location for SQL files"
       Private _QuickSetupUseManualLocation As Boolean

       Public Property QuickSetupUseManualLocation As Boolean
           Get
               Return _QuickSetupUseManualLocation
           End Get
           Set(value As Boolean)
               If Not _QuickSetupUseManualLocation.Equals(value) Then
                   _QuickSetupUseManualLocation = value
                   NotifyPropertyChanged("QuickSetupUseManualLocation")
               End If
           End Set
       End Property

#End Region

#Region "Database Connection"
       Private _SQLConnectionSettings As New SqlConnectionSettings()

#Region "Choices"
       ''' <summary>
       ''' Prism DelegateCommand pairs an execute handler with a can-execute handler. The view's
       ''' button state follows the second handler once the command raises CanExecuteChanged.
       ''' </summary>
       Private _SelectSqlServerConnectionCommand As New DelegateCommand(AddressOf SelectSqlServerConnection, AddressOf CanSelectSqlServerConnection)
       Private _TestSqlServerConnectionCommand As New DelegateCommand(AddressOf TestSqlServerConnection, AddressOf CanTestSqlServerConnection)
       Private _AvailableDatabases As ObservableCollection(Of DatabaseDescription)
       Private _SelectedDatabase As DatabaseDescription

#End Region

#End Region

#Region "Database Location"
#Region "Data Location"
       Private _SelectDataLocationCommand As New DelegateCommand(AddressOf SelectDataLocation, AddressOf CanSelectDataLocation)
#End Region

#End Region

#Region "Download StationInfo From BR"
       Const BR_LOGIN_URL As String = "https://my.vendor-portal.example/station/n/login/myriad?setup=1&reauth=1"
       Const BR_TOKEN_URL As String = "myriad6://setStationAPIKey/"
       ''' <summary>
       ''' No can-execute handler is supplied, so Prism treats this command as always executable.
       ''' </summary>
       Dim _DownloadStationInfoFromBrCommand As New DelegateCommand(AddressOf DownloadStationInfo)
       Private _BrapiKey As String
#End Region

#Region "Station Information"
       ''' <summary>
       ''' Starts True, so the station details are entered by hand unless something later changes
       ''' this.
       ''' </summary>
       Private _SetStationInfoManually As Boolean = True
       Private _StationLogoUri As String
       ''' <summary>
       ''' The station text fields start as empty strings rather than Nothing, while the logo URI
       ''' and logo file path start as Nothing.
       ''' </summary>
       Private _StationDatabaseName As String = ""
       Private _StationTagLine As String = ""
       Private _StationCallSign As String = ""
       Private _StationLogoLocalFilePath As String

#End Region

#Region "Premium Options"

#Region "Computer storage"
       Private _ComputerLocation As String

#Region "Import main logs"
       Private _ImportMainLogs As Boolean
#End Region

#End Region

#Region "Per Station Attributes"
       Private _PerStationAttributes As Boolean
#End Region

#Region "Enhance Album Title"
       Private _EnhanceAlbumTitleVisibility As Boolean
#End Region

#Region "Import Adverts"
       Private _ImportAdverts As Boolean
#End Region

#Region "Schedule Adverts"
       ''' <summary>
       ''' Advert scheduling defaults to on, while importing adverts defaults to off.
       ''' </summary>
       Private _ScheduleAdverts As Boolean = True
#End Region


#Region "Category Source"
       Private _CategorisationSource As SetupWizardCategorisationSourceEnum

#End Region

#Region "Music1 DatabaseFilename"
       Private _Music1DatabaseFilename As String
#End Region

#Region "NaturalMusic Connection String"
       Private _NaturalMusicConnectionStr As String
#End Region

#Region "Create User Account"
       ''' <summary>
       ''' Both user-account options default to True. _DidCreateUserAccount starts False and holds
       ''' whether an account was actually created.
       ''' </summary>
       Private _AutoCreateUserAccount As Boolean = True
       Private _DidCreateUserAccount As Boolean
       Private _AttemptAutoLogin As Boolean = True
#End Region

#Region "Continue without Station Enabler"
       ''' <summary>
       ''' Both on-air options start True.
       ''' </summary>
       Private _AllowOnAir As Boolean = True
       Private _AlwaysOnAir As Boolean = True
#End Region

#Region "Scheduling"
       ''' <summary>
       ''' Defaults to scheduling with this product rather than with a third party.
       ''' </summary>
       Private _ScheduleWithMyriadPlayout As Boolean = True
       Private _ScheduleWithThirdParty As Boolean
#End Region

#Region "Station Exports"
       Private _AvailableStationExportSettings As List(Of IStationExportSettings)
       Private _SelectedStationExportSettings As IStationExportSettings
       ''' <summary>
       ''' The default export folder the user starts from, used until another folder is chosen.
       ''' </summary>
       Private _StationExportFolder As String = "C:\Logfiles"
#End Region

#End Region

#Region "License"
       Private _IsEvaluationLicense As Boolean
       Private _LicenseManager As Licensing6.LicenseManager

       ''' <summary>
       ''' These are ReadOnly and are set only by the constructor, so they stay fixed for the
       ''' lifetime of the window.
       ''' </summary>
       Private ReadOnly _LicenseParams As String
       Private ReadOnly _LicenseAppId As Integer
#End Region

#Region "Navigation"
#Region "Is Enabled"
       Private _BackIsEnabled As Boolean
       ''' <summary>
       ''' The starting button states fit the Entry page: Next and Cancel are usable, while Back and
       ''' Finish start disabled.
       ''' </summary>
       Private _NextIsEnabled As Boolean = True
       Private _FinishIsEnabled As Boolean
       Private _CancelIsEnabled As Boolean = True

#End Region

#Region "Is Visible"

       ''' <summary>
       ''' Visibility uses the same starting pattern: Back and Finish are hidden until later pages
       ''' change these values.
       ''' </summary>
       Private _BackIsVisible As Boolean = False
       Private _NextIsVisible As Boolean = True
       Private _FinishIsVisible As Boolean = False
       Private _CancelIsVisible As Boolean = True

#End Region

#End Region

#Region "Busy"
       Private _IsBusy As Boolean
#End Region

#Region "Guid"
       Private _ApplicationName As String
#End Region


#Region "IProgress"
       Private _Progress As ProgressClass
       Private _SetupProgressActions As ProgressClass
#End Region

#Region "Quick Setup"
       ''' <summary>
       ''' Starts at Checking, so the quick-setup database type stays undetermined until something
       ''' assigns a real value.
       ''' </summary>
       Private _QuickSetupDatabaseType As QuickSetupDatabaseTypeEnum = QuickSetupDatabaseTypeEnum.Checking

       ''' <summary>
       ''' Every import option defaults to on except file locations, which stays off unless the user
       ''' asks for it.
       ''' </summary>
       Private _ImportAudioSettings As Boolean = True
       Private _ImportSQLSettings As Boolean = True
       Private _ImportFileLocations As Boolean = False
       Private _ImportApplicationSettings As Boolean = True
#End Region

#Region "Setup Type"
       ''' <summary>
       ''' Starts at Unknown until a setup type is chosen.
       ''' </summary>
       Private _SetupType As SetupWizardSetupTypeEnum = SetupWizardSetupTypeEnum.Unknown

#End Region

#Region "Summary Page"
       ''' <summary>
       ''' The generic command receives the clicked Hyperlink as its parameter and passes it to
       ''' OpenSummaryHyperlink.
       ''' </summary>
       Private _SummaryHyperlinkCommand As New DelegateCommand(Of Hyperlink)(AddressOf OpenSummaryHyperlink)
#End Region

#Region "Page Visibility"

#End Region

#Region "Computer Location"

#End Region

#End Region

#Region "Methods"

#End Region

#Region "Events"

#End Region

#Region "Dialogs"

#End Region


#Region "Form Designer"
#Region "Visual Basic"

#End Region
#End Region


End Class
