' Code-behind for a license details window that serves as its own binding source. Assigning the
' license manager raises a change notification for every property, so the computed texts
' (features, license type, evaluation state, remaining time) are read again. Those texts come from
' the manager, and the first two also come from its optional features delegate. Installing a key
' shows the licensing window, then re-reads the evaluation expiry and refreshes all bindings. The
' renew button fetches the license again, and a one-second timer keeps the remaining-time text
' current.
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports Prism.Commands

Partial Class LicenseDetailsWindow
	Implements INotifyPropertyChanged

	Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' Passing Nothing as the name tells WPF bindings that all properties changed, which the
	''' setters and handlers below rely on.
	''' </summary>
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Private ReadOnly _WindowWatcher As New WindowWatcher(Me)

	Private WithEvents _LicenseManager As Licensing6.LicenseManager

	Public Property LicenseManager As Licensing6.LicenseManager
		Get
			Return _LicenseManager
		End Get
		Private Set(value As Licensing6.LicenseManager)
			' When no manager is held yet, any value is taken, even Nothing. The whole-object
			' notification is used because every computed text depends on the manager. The command
			' refresh runs through DispatchService.
			If _LicenseManager Is Nothing OrElse Not _LicenseManager.Equals(value) Then
				_LicenseManager = value
				NotifyPropertyChanged(Nothing)
				DispatchService.Invoke(Sub()
										   InstallLicenseKeyCommand.RaiseCanExecuteChanged()
									   End Sub)
			End If
		End Set
	End Property

	Private _AppDetails As LicensedAppDetails
	Public Property AppDetails As LicensedAppDetails
		Get
			Return _AppDetails
		End Get
		Set(value As LicensedAppDetails)
			' Same guard as LicenseManager, but only AppDetails is announced, since no computed
			' text reads it.
			If _AppDetails Is Nothing OrElse Not _AppDetails.Equals(value) Then
				_AppDetails = value
				NotifyPropertyChanged(NameOf(AppDetails))
			End If
		End Set
	End Property


	Private _ShowLicenseKey As Boolean

	Public Property ShowLicenseKey As Boolean
		Get
			Return _ShowLicenseKey
		End Get
		Private Set(value As Boolean)
			' The setter is private, so only the three-argument constructor can turn the key
			' display on.
			If Not _ShowLicenseKey.Equals(value) Then
				_ShowLicenseKey = value
				NotifyPropertyChanged(NameOf(ShowLicenseKey))
			End If
		End Set
	End Property

	''' <summary>
	''' Falls back in order: no manager gives the minimal-feature text, and no delegate gives the
	''' standard text. Otherwise the delegate fills event args built from FeaturesCode and
	''' LicenseType, and their Features are returned.
	''' </summary>
	Public ReadOnly Property AvailableFeatures As String
		Get
			If _LicenseManager Is Nothing Then
				Return GeneralResources.NoLicenseInstalledMinimalFeatureSetOnlyText
			End If
			If _LicenseManager.RequestFeaturesDelegate Is Nothing Then
				Return GeneralResources.StandardFeaturesAvailableText
			End If
			With _LicenseManager
				Dim e As New RequestFeaturesEventArgs(.FeaturesCode, .LicenseType)
				_LicenseManager.RequestFeaturesDelegate.Invoke(Me, e)
				Return e.Features
			End With
		End Get
	End Property

	''' <summary>
	''' Works like AvailableFeatures but returns LicenseTypeInfo. The delegate is invoked again on
	''' each read.
	''' </summary>
	Public ReadOnly Property LicenseType As String
		Get
			If _LicenseManager Is Nothing Then
				Return GeneralResources.NoLicenseInstalledText
			End If
			If _LicenseManager.RequestFeaturesDelegate Is Nothing Then
				Return GeneralResources.StandardText
			End If
			With _LicenseManager
				Dim e As New RequestFeaturesEventArgs(.FeaturesCode, .LicenseType)
				_LicenseManager.RequestFeaturesDelegate.Invoke(Me, e)
				Return e.LicenseTypeInfo
			End With
		End Get
	End Property

	''' <summary>
	''' Gives Nothing for a missing manager or a non-evaluation license. An evaluation license that
	''' also has an ExpiryDateUtc gets the expired-and-evaluating text.
	''' </summary>
	Public ReadOnly Property EvaluationLicenseType As String
		Get
			If _LicenseManager Is Nothing Then
				Return Nothing
			End If
			With _LicenseManager
				If Not .IsEvaluationLicense Then
					Return Nothing
				End If
				If .ExpiryDateUtc IsNot Nothing Then
					Return GeneralResources.LicenseExpiredUsingEvaluationPeriodText
				End If
				Return GeneralResources.EvaluationLicenseText
			End With
		End Get
	End Property

	''' <summary>
	''' Copied from the manager in CheckEvaluationExpiry. Nothing means this run has no expiry to
	''' count down.
	''' </summary>
	Private _EvaluationThisRunExpiryDateUtc As DateTime?

	''' <summary>
	''' With the cached expiry 90 seconds ahead, a 1:30 TimeSpan is trimmed to minutes and seconds
	''' and placed in the until-restart text.
	''' </summary>
	Public ReadOnly Property EvaluationTimeRemaining As String
		Get
			If _LicenseManager Is Nothing Then
				Return GeneralResources.NotApplicableInitialsText
			End If
			If _EvaluationThisRunExpiryDateUtc Is Nothing Then
				Return String.Format(GeneralResources.NoRestrictionsForFirst0DaysText, _LicenseManager.EvaluationFreeRunDays)
			End If
			Return String.Format(GeneralResources.ValueUntilRestartRequiredText,
							  ModGeneral.TrimmedTime(_EvaluationThisRunExpiryDateUtc.Value - DateTime.UtcNow, TrimTimeParts.LMinsSecs))
		End Get
	End Property

	''' <summary>
	''' System.Timers.Timer raises Elapsed on a thread-pool thread. The handler only announces the
	''' remaining-time text so the binding reads it again.
	''' </summary>
	Private WithEvents _EvaluationExpiryTimer As Timer
	Private Sub _EvaluationExpiryTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _EvaluationExpiryTimer.Elapsed
		NotifyPropertyChanged(NameOf(EvaluationTimeRemaining))
	End Sub

	Public Sub New(licenseManager As Licensing6.LicenseManager, appDetails As LicensedAppDetails)
		InitializeComponent()
		Me.LicenseManager = licenseManager
		Me.AppDetails = appDetails
	End Sub

	Public Sub New(licenseManager As Licensing6.LicenseManager, appDetails As LicensedAppDetails, showLicenseKey As Boolean)
		InitializeComponent()
		Me.ShowLicenseKey = showLicenseKey
		Me.LicenseManager = licenseManager
		Me.AppDetails = appDetails
	End Sub

	Private Sub LicenseStatusWindow_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
		' Makes binding conversions such as dates and numbers follow the thread culture rather
		' than WPF's default language.
		Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
		If _LicenseManager Is Nothing Then
			Exit Sub
		End If

	End Sub

	''' <summary>
	''' Any running timer is stopped first, so a non-evaluation license or a run without expiry
	''' leaves it stopped. The timer is created once, ticks every second with AutoReset, and is
	''' reused on later calls.
	''' </summary>
	Private Sub CheckEvaluationExpiry()
		If _LicenseManager Is Nothing Then
			Exit Sub
		End If
		If _EvaluationExpiryTimer IsNot Nothing Then
			_EvaluationExpiryTimer.Stop()
		End If
		With _LicenseManager
			If Not .IsEvaluationLicense Then
				Exit Sub
			End If

			_EvaluationThisRunExpiryDateUtc = .EvaluationThisRunExpiryDateUtc

			NotifyPropertyChanged(NameOf(EvaluationTimeRemaining))
			If _EvaluationThisRunExpiryDateUtc Is Nothing Then
				Exit Sub
			End If
			If _EvaluationExpiryTimer Is Nothing Then
				_EvaluationExpiryTimer = New Timer(1000) With {.AutoReset = True}
			End If
			_EvaluationExpiryTimer.Start()
		End With
	End Sub

	Private ReadOnly _InstallLicenseKeyCommand As New DelegateCommand(AddressOf InstallLicenseKey)
	Public ReadOnly Property InstallLicenseKeyCommand As DelegateCommand
		Get
			Return _InstallLicenseKeyCommand
		End Get
	End Property

	''' <summary>
	''' The features code is recorded before the licensing window opens. Afterwards the evaluation
	''' state and all bindings are refreshed whatever happened. For example, a code changing from A
	''' to B shows the restart notice, while an unchanged code returns early.
	''' </summary>
	Private Sub InstallLicenseKey()
		With _LicenseManager
			Dim oldFeaturesCode As String = .FeaturesCode
			.ShowLicensingWindow(Me)
			CheckEvaluationExpiry()
			NotifyPropertyChanged(Nothing)
			If oldFeaturesCode = .FeaturesCode Then
				Exit Sub
			End If
			DispatchService.Invoke(Sub()
									   MessageBox.Show(
										   String.Format(GeneralResources.YouMayNeedToRestartForChangesToYourLicensedFeaturesToTakeEffectText,
													AppDetails.ApplicationTitle),
										AppDetails.ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
								   End Sub)
		End With
	End Sub

	Private Sub _LicenseManager_LicenseInstalled(sender As Object, e As LicenseInstalledEventArgs) Handles _LicenseManager.LicenseInstalled
	End Sub

	''' <summary>
	''' Only IsEvaluationLicense is forwarded, as the EvaluationLicenseType text that depends on it.
	''' </summary>
	Private Sub _LicenseManager_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
		Handles _LicenseManager.PropertyChanged
		Select Case e.PropertyName
			Case NameOf(_LicenseManager.IsEvaluationLicense)
				NotifyPropertyChanged(NameOf(EvaluationLicenseType))
		End Select
	End Sub

	''' <summary>
	''' 	Renew license button has been clicked to re-fetch the license.
	''' </summary>
	Private Async Sub RenewButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles RenewButton.Click
		' The button stays disabled and a wait cursor shows while the renewal call is started.
		RenewButton.IsEnabled = False
		Using New WaitCursor
			Await Task.Run(
					 Sub()
						 With _LicenseManager
							 DispatchService.Invoke(
							   Async Sub()
								   ' A True result refreshes every binding, because the fetched
								   ' license can change all the computed texts.
								   If Await .GetValidLicenseAsync(AppDetails.AppProductId, AppDetails.AppAssemblyName, True, False) Then
									   'new license made valid
									   NotifyPropertyChanged(Nothing)
								   End If
							   End Sub)
						 End With
					 End Sub)
		End Using

		RenewButton.IsEnabled = True
	End Sub
End Class
