Imports System.Collections.ObjectModel
Imports GaldeLio.MyriadDatabaseCore6.StationExports
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Prism.Commands

' The wizard's bound properties over the backing fields its other files declare.
Partial Class SetupWizard

    ''' <summary>
    ''' Starts as an empty string, not Nothing. String.Equals counts "" and Nothing as different, so
    ''' setting DataLocation to Nothing still raises a change.
    ''' </summary>
    Private _DataLocation As String = ""

    ''' <summary>
    ''' SelectSqlServerConnection replaces this with a new settings object when its dialog returns
    ''' True. Whether that new object counts as a change rests on SqlConnectionSettings.Equals.
    ''' </summary>
    Public Property SQLConnectionSettings As SqlConnectionSettings
        Get
            Return _SQLConnectionSettings
        End Get
        Set(value As SqlConnectionSettings)
            ' While the field is Nothing, any assignment, even Nothing, is stored and notified;
            ' after that, the type's Equals decides.
            If _SQLConnectionSettings Is Nothing OrElse Not _SQLConnectionSettings.Equals(value) Then
                _SQLConnectionSettings = value
                NotifyPropertyChanged("SQLConnectionSettings")
                ' CanTestSqlServerConnection reads ServerNameInstance from this property, so the
                ' test command is told to query its can-execute state again.
                _TestSqlServerConnectionCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' ObservableCollection does not override Equals, so only a different collection object counts
    ''' as a change. Adding or removing items raises the collection's own events, not this
    ''' property's.
    ''' </summary>
    Public Property AvailableDatabases As ObservableCollection(Of DatabaseDescription)
        Get
            Return _AvailableDatabases
        End Get
        Set(value As ObservableCollection(Of DatabaseDescription))
            If _AvailableDatabases Is Nothing OrElse Not _AvailableDatabases.Equals(value) Then
                _AvailableDatabases = value
                NotifyPropertyChanged("AvailableDatabases")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Takes any value while the field is Nothing; after that, DatabaseDescription.Equals decides
    ''' whether bindings hear of it.
    ''' </summary>
    Public Property SelectedDatabase As DatabaseDescription
        Get
            Return _SelectedDatabase
        End Get
        Set(value As DatabaseDescription)
            If _SelectedDatabase Is Nothing OrElse Not _SelectedDatabase.Equals(value) Then
                _SelectedDatabase = value
                NotifyPropertyChanged("SelectedDatabase")
            End If
        End Set
    End Property

    ''' <summary>
    ''' SelectDataLocation sets this to the folder part of the file name its dialog returns. The
    ''' comparison is ordinal and case-sensitive, so changing "Data" to "data" notifies.
    ''' </summary>
    Public Property DataLocation As String
        Get
            Return _DataLocation
        End Get
        Set(value As String)
            ' The shared String.Equals treats two Nothings as equal and never throws when either
            ' side is Nothing.
            If Not String.Equals(_DataLocation, value) Then
                _DataLocation = value
                NotifyPropertyChanged("DataLocation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and notified as given; nothing here checks its form.
    ''' </summary>
    Public Property BRAPIKey As String
        Get
            Return _BrapiKey
        End Get
        Set(value As String)
            If Not String.Equals(_BrapiKey, value) Then
                _BrapiKey = value
                NotifyPropertyChanged("BRAPIKey")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same ordinal string comparison as DataLocation: only a different value raises the notice.
    ''' </summary>
    Public Property StationDatabaseName As String
        Get
            Return _StationDatabaseName
        End Get
        Set(value As String)
            If Not String.Equals(_StationDatabaseName, value) Then
                _StationDatabaseName = value
                NotifyPropertyChanged("StationDatabaseName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting the same text again raises nothing, so a binding writing back its own value does not
    ''' loop.
    ''' </summary>
    Public Property StationCallSign As String
        Get
            Return _StationCallSign
        End Get
        Set(value As String)
            If Not String.Equals(_StationCallSign, value) Then
                _StationCallSign = value
                NotifyPropertyChanged("StationCallSign")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Follows the same string rule; Nothing and "" count as different values.
    ''' </summary>
    Public Property StationTagLine As String
        Get
            Return _StationTagLine
        End Get
        Set(value As String)
            If Not String.Equals(_StationTagLine, value) Then
                _StationTagLine = value
                NotifyPropertyChanged("StationTagLine")
            End If
        End Set
    End Property

    ''' <summary>
    ''' DownloadBDotRLogo builds a Uri from this value, so Nothing or text that is no absolute URI
    ''' makes that call throw. The setter does not check the value.
    ''' </summary>
    Public Property StationLogoUri As String
        Get
            Return _StationLogoUri
        End Get
        Set(value As String)
            If Not String.Equals(_StationLogoUri, value) Then
                _StationLogoUri = value
                NotifyPropertyChanged("StationLogoUri")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean.Equals compares values, so setting the value already held raises nothing.
    ''' </summary>
    Public Property ImportMainLogs As Boolean
        Get
            Return _ImportMainLogs
        End Get
        Set(value As Boolean)
            If Not _ImportMainLogs.Equals(value) Then
                _ImportMainLogs = value
                NotifyPropertyChanged("ImportMainLogs")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same Boolean rule: only a real flip of the value notifies.
    ''' </summary>
    Public Property ImportAdverts As Boolean
        Get
            Return _ImportAdverts
        End Get
        Set(value As Boolean)
            If Not _ImportAdverts.Equals(value) Then
                _ImportAdverts = value
                NotifyPropertyChanged("ImportAdverts")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each of these flags is stored on its own; no setter here changes another flag.
    ''' </summary>
    Public Property ScheduleAdverts As Boolean
        Get
            Return _ScheduleAdverts
        End Get
        Set(value As Boolean)
            If Not _ScheduleAdverts.Equals(value) Then
                _ScheduleAdverts = value
                NotifyPropertyChanged("ScheduleAdverts")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Notifies only when the value actually changes.
    ''' </summary>
    Public Property PerStationAttributes As Boolean
        Get
            Return _PerStationAttributes
        End Get
        Set(value As Boolean)
            If Not _PerStationAttributes.Equals(value) Then
                _PerStationAttributes = value
                NotifyPropertyChanged("PerStationAttributes")
            End If
        End Set
    End Property

    Public Property EnhanceAlbumTitleVisibility As Boolean
        Get
            Return _EnhanceAlbumTitleVisibility
        End Get
        Set(value As Boolean)
            If Not _EnhanceAlbumTitleVisibility.Equals(value) Then
                _EnhanceAlbumTitleVisibility = value
                NotifyPropertyChanged("EnhanceAlbumTitleVisibility")
            End If
        End Set
    End Property

    ''' <summary>
    ''' An enum's Equals compares the underlying values, so this behaves like the Booleans.
    ''' </summary>
    Public Property CategorisationSource As SetupWizardCategorisationSourceEnum
        Get
            Return _CategorisationSource
        End Get
        Set(value As SetupWizardCategorisationSourceEnum)
            If Not _CategorisationSource.Equals(value) Then
                _CategorisationSource = value
                NotifyPropertyChanged("CategorisationSource")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only a change of value reaches bindings.
    ''' </summary>
    Public Property AutoCreateUserAccount As Boolean
        Get
            Return _AutoCreateUserAccount
        End Get
        Set(value As Boolean)
            If Not _AutoCreateUserAccount.Equals(value) Then
                _AutoCreateUserAccount = value
                NotifyPropertyChanged("AutoCreateUserAccount")
            End If
        End Set
    End Property

    Public Property AttemptAutoLogin As Boolean
        Get
            Return _AttemptAutoLogin
        End Get
        Set(value As Boolean)
            If Not _AttemptAutoLogin.Equals(value) Then
                _AttemptAutoLogin = value
                NotifyPropertyChanged("AttemptAutoLogin")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting AllowOnAir does not touch AlwaysOnAir, or the reverse; any link between them is kept
    ''' elsewhere.
    ''' </summary>
    Public Property AllowOnAir As Boolean
        Get
            Return _AllowOnAir
        End Get
        Set(value As Boolean)
            If Not _AllowOnAir.Equals(value) Then
                _AllowOnAir = value
                NotifyPropertyChanged("AllowOnAir")
            End If
        End Set
    End Property

    Public Property AlwaysOnAir As Boolean
        Get
            Return _AlwaysOnAir
        End Get
        Set(value As Boolean)
            If Not _AlwaysOnAir.Equals(value) Then
                _AlwaysOnAir = value
                NotifyPropertyChanged("AlwaysOnAir")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ScheduleWithMyriadPlayout and ScheduleWithThirdParty are stored independently; both can hold
    ''' True at once as far as these setters go.
    ''' </summary>
    Public Property ScheduleWithMyriadPlayout As Boolean
        Get
            Return _ScheduleWithMyriadPlayout
        End Get
        Set(value As Boolean)
            If Not _ScheduleWithMyriadPlayout.Equals(value) Then
                _ScheduleWithMyriadPlayout = value
                NotifyPropertyChanged("ScheduleWithMyriadPlayout")
            End If
        End Set
    End Property

    Public Property ScheduleWithThirdParty As Boolean
        Get
            Return _ScheduleWithThirdParty
        End Get
        Set(value As Boolean)
            If Not _ScheduleWithThirdParty.Equals(value) Then
                _ScheduleWithThirdParty = value
                NotifyPropertyChanged("ScheduleWithThirdParty")
            End If
        End Set
    End Property

    ''' <summary>
    ''' List(Of T) neither overrides Equals nor raises events, so changing its items in place
    ''' updates no binding; only assigning a different list notifies.
    ''' </summary>
    Public Property AvailableStationExportSettings As List(Of IStationExportSettings)
        Get
            Return _AvailableStationExportSettings
        End Get
        Set(value As List(Of IStationExportSettings))
            If _AvailableStationExportSettings Is Nothing OrElse Not _AvailableStationExportSettings.Equals(value) Then
                _AvailableStationExportSettings = value
                NotifyPropertyChanged("AvailableStationExportSettings")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Takes any value while the field is Nothing; after that, the implementation's Equals decides.
    ''' </summary>
    Public Property SelectedStationExportSettings As IStationExportSettings
        Get
            Return _SelectedStationExportSettings
        End Get
        Set(value As IStationExportSettings)
            If _SelectedStationExportSettings Is Nothing OrElse Not _SelectedStationExportSettings.Equals(value) Then
                _SelectedStationExportSettings = value
                NotifyPropertyChanged("SelectedStationExportSettings")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Another ordinal string property; it is stored without checking that the folder exists.
    ''' </summary>
    Public Property StationExportFolder As String
        Get
            Return _StationExportFolder
        End Get
        Set(value As String)
            If Not String.Equals(_StationExportFolder, value) Then
                _StationExportFolder = value
                NotifyPropertyChanged("StationExportFolder")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Notifies only when the value changes.
    ''' </summary>
    Public Property IsEvaluationLicense As Boolean
        Get
            Return _IsEvaluationLicense
        End Get
        Set(value As Boolean)
            If Not _IsEvaluationLicense.Equals(value) Then
                _IsEvaluationLicense = value
                NotifyPropertyChanged("IsEvaluationLicense")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Takes any value while the field is Nothing; after that, LicenseManager.Equals decides.
    ''' </summary>
    Public Property LicenseManager As Licensing6.LicenseManager
        Get
            Return _LicenseManager
        End Get
        Set(value As Licensing6.LicenseManager)
            If _LicenseManager Is Nothing OrElse Not _LicenseManager.Equals(value) Then
                _LicenseManager = value
                NotifyPropertyChanged("LicenseManager")
            End If
        End Set
    End Property

    ''' <summary>
    ''' CanSelectSqlServerConnection, CanTestSqlServerConnection and CanSelectDataLocation all test
    ''' Not IsBusy. Each change therefore raises CanExecuteChanged on the three commands after the
    ''' property notice, so their buttons re-query and follow the busy state.
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            If Not _IsBusy.Equals(value) Then
                _IsBusy = value
                NotifyPropertyChanged("IsBusy")
                _SelectSqlServerConnectionCommand.RaiseCanExecuteChanged()
                _TestSqlServerConnectionCommand.RaiseCanExecuteChanged()
                _SelectDataLocationCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Enabled and Visible flags of each button are set independently; hiding a button leaves
    ''' its Enabled value as it was.
    ''' </summary>
    Public Property BackIsEnabled As Boolean
        Get
            Return _BackIsEnabled
        End Get
        Set(value As Boolean)
            If Not _BackIsEnabled.Equals(value) Then
                _BackIsEnabled = value
                NotifyPropertyChanged("BackIsEnabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Notifies only on a real change, like the other button flags.
    ''' </summary>
    Public Property NextIsEnabled As Boolean
        Get
            Return _NextIsEnabled
        End Get
        Set(value As Boolean)
            If Not _NextIsEnabled.Equals(value) Then
                _NextIsEnabled = value
                NotifyPropertyChanged("NextIsEnabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Follows the same value-change rule as Back and Next.
    ''' </summary>
    Public Property FinishIsEnabled As Boolean
        Get
            Return _FinishIsEnabled
        End Get
        Set(value As Boolean)
            If Not _FinishIsEnabled.Equals(value) Then
                _FinishIsEnabled = value
                NotifyPropertyChanged("FinishIsEnabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored on its own; no other flag here reacts to it.
    ''' </summary>
    Public Property CancelIsEnabled As Boolean
        Get
            Return _CancelIsEnabled
        End Get
        Set(value As Boolean)
            If Not _CancelIsEnabled.Equals(value) Then
                _CancelIsEnabled = value
                NotifyPropertyChanged("CancelIsEnabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A change of visibility raises only its own notice.
    ''' </summary>
    Public Property BackIsVisible As Boolean
        Get
            Return _BackIsVisible
        End Get
        Set(value As Boolean)
            If Not _BackIsVisible.Equals(value) Then
                _BackIsVisible = value
                NotifyPropertyChanged("BackIsVisible")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only a change of value notifies bindings.
    ''' </summary>
    Public Property NextIsVisible As Boolean
        Get
            Return _NextIsVisible
        End Get
        Set(value As Boolean)
            If Not _NextIsVisible.Equals(value) Then
                _NextIsVisible = value
                NotifyPropertyChanged("NextIsVisible")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Follows the same pattern as the other button flags.
    ''' </summary>
    Public Property FinishIsVisible As Boolean
        Get
            Return _FinishIsVisible
        End Get
        Set(value As Boolean)
            If Not _FinishIsVisible.Equals(value) Then
                _FinishIsVisible = value
                NotifyPropertyChanged("FinishIsVisible")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Last of the button flags; it notifies only on a change.
    ''' </summary>
    Public Property CancelIsVisible As Boolean
        Get
            Return _CancelIsVisible
        End Get
        Set(value As Boolean)
            If Not _CancelIsVisible.Equals(value) Then
                _CancelIsVisible = value
                NotifyPropertyChanged("CancelIsVisible")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only with no change notice, so a binding reads the command when it binds; the backing
    ''' field has to be set before that.
    ''' </summary>
    Public ReadOnly Property SelectSqlServerConnectionCommand As DelegateCommand
        Get
            Return _SelectSqlServerConnectionCommand
        End Get
    End Property

    ''' <summary>
    ''' Its can-execute state is refreshed by the SQLConnectionSettings and IsBusy setters.
    ''' </summary>
    Public ReadOnly Property TestSqlServerConnectionCommand As DelegateCommand
        Get
            Return _TestSqlServerConnectionCommand
        End Get
    End Property

    ''' <summary>
    ''' Its can-execute state is refreshed only by the IsBusy setter.
    ''' </summary>
    Public ReadOnly Property SelectDataLocationCommand As DelegateCommand
        Get
            Return _SelectDataLocationCommand
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other three commands, no setter in this file raises its CanExecuteChanged.
    ''' </summary>
    Public ReadOnly Property DownloadStationInfoFromBrCommand As DelegateCommand
        Get
            Return _DownloadStationInfoFromBrCommand
        End Get
    End Property

End Class
