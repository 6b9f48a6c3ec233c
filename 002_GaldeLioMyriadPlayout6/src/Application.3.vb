' Part of the WPF application object that reacts to licence events, holds application-wide state
' and saves finished recordings. Licence events may arrive off the UI thread, so message boxes and
' shutdown are queued onto the dispatcher; expiry warnings may also be sent as a database
' notification. The ActiveStations dictionary drives wiring: the first station added points
' Favourites, the shared web service host and every SmartInfo engine at its id, and removing the
' last one resets them to 0. Most property setters compare with the stored value and raise
' PropertyChanged only when it differs or was Nothing.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Encoder1.Core
Imports GaldeLio.Licensing6
Imports GaldeLio.Localisation
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadDatabaseCore6.SmartInfo
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.UI.SmartInfo
Imports GaldeLio.MyriadPlayout6.Connections
Imports GaldeLio.Publishing6
Imports GaldeLio.SmoothStream6
Imports NetSparkle

Partial Public Class Application
	Inherits System.Windows.Application
	Implements IAppCallback, INotifyPropertyChanged

	''' <summary>
	''' Returns early when there is no application dispatcher or shutdown has begun, because the
	''' queued message box and shutdown could then never run.
	''' </summary>
	Private Sub _LicenseManager_EvaluationLicenseRunExpired(sender As Licensing6.LicenseManager, e As Licensing6.LicenseManager.EvaluationLicenseRunExpiredParams) Handles _LicenseManager.EvaluationLicenseRunExpired
		If Application.Current?.Dispatcher Is Nothing OrElse Application.Current.Dispatcher.HasShutdownStarted Then
			Return
		End If

		' Queued with InvokeAsync because MessageBox and Shutdown must run on the dispatcher
		' thread. ExitInProgress is set before Shutdown so it is already true once shutdown
		' begins.
		Application.Current.Dispatcher.InvokeAsync(
			Sub()
				MessageBox.Show(New StringBuilder(String.Format(Localisation.My.Resources.GeneralResources.YourEvaluationTimeHasExpired0WillNowCloseText, My.Application.Info.ProductName)).ToString, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
				ExitInProgress = True
				Application.Current.Shutdown()
			End Sub)
	End Sub

	''' <summary>
	''' Site licences are ignored. Otherwise the days left select the reaction: under 8 gives an
	''' exclamation box plus a database notification, 8 to 14 gives an information box only, and 15
	''' or more gives nothing.
	''' </summary>
	Private Sub _LicenseManager_LicenseExpiryPeriodicUpdate(sender As Object, e As Licensing6.LicenseManager.LicenseExpiryPeriodicUpdateEventArgs) Handles _LicenseManager.LicenseExpiryPeriodicUpdate
		If e IsNot Nothing Then
			Select Case e.LicenseType
				Case LicenseTypeEnum.SiteLicense
					' No notifications if site license
				Case Else
					Dim strMessage As String = Nothing
					Dim boxImage As MessageBoxImage = MessageBoxImage.Exclamation
					' Floor rounds down, so 7.9 days becomes 7 and falls in the under-8 band. 1.5
					' days becomes 1 and selects the imminent-expiry text, as does a negative
					' TimeLeft: -0.5 floors to -1.
					Dim daysFromExpiry As Integer = CInt(Math.Floor(e.TimeLeft.TotalDays))
					Select Case daysFromExpiry
						Case Is < 8
							If daysFromExpiry < 2 Then
								strMessage = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.LicenseRenewFailedExpiryImminentWarningText, vbLf, Localisation.My.Resources.GeneralResources.ContactSysAdminText)
							Else
								strMessage = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.LicenseRenewFailedExpiryNextValueDaysWarningText, daysFromExpiry, vbLf, Localisation.My.Resources.GeneralResources.ContactSysAdminText)
							End If

							' The short notification text carries the day count. The long text
							' below adds the full warning and this machine's name, so recipients
							' can tell which computer raised it.
							Dim notificationParams As NotificationParams = Manager.GetNotificationParams(NotificationTypeEnum.LicenseExpiryWarning, New String() {
																									 String.Format(Localisation.My.Resources.GeneralResources.ExpiresInLessThan0DaysText, daysFromExpiry)})

							notificationParams.LongText = $"{strMessage}{Environment.NewLine}{Environment.NewLine} {(String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.SentFrom0Text, Environment.MachineName))}"
							' With no open database or notification manager the notification is
							' skipped, but the message box below is still shown.
							MyriadDatabase?.NotificationManager?.SendNotificationAsync(NotificationTypeEnum.LicenseExpiryWarning, Nothing, notificationParams)
						Case Is < 15
							strMessage = String.Format(MyriadDatabaseCore6.My.Resources.DatabaseResources.YourCurrentLicenseWillExpireWithinNext0DaysMyriadWillContinueToTryRenewInBackgroundText, daysFromExpiry, vbLf, Localisation.My.Resources.GeneralResources.PleaseContactYourSystemAdministratorOrGaldeLioForMoreInformationText)
							boxImage = MessageBoxImage.Information

					End Select

					' strMessage stays Nothing when 15 or more days remain, so the comparison is
					' false and no box appears.
					If strMessage > "" Then
						' Queued rather than shown inline, so the licence manager's handler
						' returns without waiting for the user to close the box.
						Dispatcher.InvokeAsync(
							Sub()
								MessageBox.Show(strMessage, GetApplicationTitle, MessageBoxButton.OK, boxImage)
							End Sub
						)
					End If
			End Select
		End If
	End Sub


	<NotLocalizable>
	Friend Sub UpdateLicenseManagerAppData()
		' Try and update the license manager with extra data for application analytics
		Dim appData As String = ""
		' Any exception is swallowed. Because the assignment to SharedLicenseApplicationData comes
		' last, a failure leaves the previous value in place.
		Try
			appData &= $"v{GetApplicationVersionString()};"
			If MyriadDatabase IsNot Nothing Then
				' Add database name
				appData &= $" Database:'{MyriadDatabase.DatabaseName}';"
			End If
			If ActiveStations.Any Then
				' Add station name (of first open station)
				appData &= $" Station:'{ActiveStations.FirstOrDefault.Value.StationInfo.StationName}';"
			End If
			LicenseManager.SharedLicenseApplicationData = appData.Trim
		Catch ex As Exception

		End Try
	End Sub

	Friend ReadOnly Property AllowedFeatures As AllowedFeaturesClass
		Get
			Return _AllowedFeatures
		End Get
	End Property

#Region "My.Database Code"

	''' <summary>
	''' Declared WithEvents so the LogActionEvent handler below follows whichever database is
	''' assigned through the property.
	''' </summary>
	Private WithEvents _MyriadDatabase As MyriadDatabase

	Public Property MyriadDatabase As MyriadDatabase
		Get
			Return _MyriadDatabase
		End Get
		Private Set(value As MyriadDatabase)
			' Assigning Nothing while the field is already Nothing still raises PropertyChanged,
			' because of the first test.
			If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
				_MyriadDatabase = value
				NotifyPropertyChanged("MyriadDatabase")
			End If
		End Set
	End Property

	''' <summary>
	''' Database log items are forwarded to the directory without waiting. Nothing items are
	''' dropped.
	''' </summary>
	Private Sub _MyriadDatabase_LogActionEvent(sender As MyriadDatabase, logItem As GaldeLio.Directory6.EventItem) Handles _MyriadDatabase.LogActionEvent
		If logItem IsNot Nothing Then
			AddEventToDirectoryAsync(logItem)
		End If
	End Sub

#End Region

#Region "My.LocationInfo Code"

	Private _LocationInfo As LocationInfo

	Public Property LocationInfo As LocationInfo
		Get
			Return _LocationInfo
		End Get
		Set(value As LocationInfo)
			If _LocationInfo Is Nothing OrElse Not _LocationInfo.Equals(value) Then
				_LocationInfo = value
				NotifyPropertyChanged("LocationInfo")
			End If
		End Set
	End Property

#End Region


#Region "My.ActiveStations Code"

	''' <summary>
	''' Keyed by station id. The "first" station used throughout is whichever entry the dictionary
	''' enumerates first.
	''' </summary>
	Public ReadOnly Property ActiveStations As ObservableDictionary(Of Integer, ActiveStationInfo)
		Get
			Return _ActiveStations
		End Get
	End Property

	''' <summary>
	''' Retrieves the first open station (if any)
	''' </summary>
	Public Function GetFirstActiveStation() As ActiveStationInfo
		If ActiveStations.Count = 0 Then
			Return Nothing
		Else
			Return ActiveStations.Values.FirstOrDefault
		End If
	End Function

	''' <summary>
	''' Returns -1 when no station is open, so callers can tell this apart from a real id.
	''' </summary>
	Public Function GetFirstActiveStationId() As Integer
		If ActiveStations.Count = 0 Then
			Return -1
		Else
			Return ActiveStations.Keys.FirstOrDefault
		End If
	End Function

	Public Function GetFirstActiveAttributesStationId() As Integer
		If ActiveStations.Count = 0 Then
			Return -1
		Else
			' Any exception, such as a station whose StationInfo is Nothing, is mapped to the same
			' -1 used for "no station".
			Try
				Return ActiveStations.Values.FirstOrDefault.StationInfo.FamilyStationId
			Catch ex As Exception
				Return -1
			End Try
		End If
	End Function

	''' <summary>
	''' Ignores Nothing or a station without StationInfo. A duplicate id is also ignored, which
	''' keeps the existing entry and does not repeat the first-station wiring.
	''' </summary>
	Friend Sub AddActiveStation(activeStation As ActiveStationInfo)
		If activeStation?.StationInfo Is Nothing Then
			Exit Sub
		End If

		Dim stationId As Integer = activeStation.StationInfo.StationId
		If ActiveStations.ContainsKey(stationId) Then
			Exit Sub
		End If

		' If adding fails the error is reported and the method stops, so the current user and the
		' first-station wiring are not applied.
		Try
			ActiveStations.Add(stationId, activeStation)
			activeStation.SetCurrentUser(My.Application.CurrentUser)
		Catch ex As Exception
			ReportError(MyriadDatabaseCore6.My.Resources.DatabaseResources.AddingNewOpenStationToMyriadPlayoutText, ex, False)
			Exit Sub
		End Try


		'Set up the first open station to receive commands from the favourites page
		If ActiveStations.Count = 1 Then
			' Only the station that makes the dictionary hold exactly one entry sets these
			' targets. Later stations leave Favourites, the web host and the SmartInfo engines
			' unchanged.
			If Favourites IsNot Nothing Then
				Favourites.StationId = stationId
				Favourites.SplitManagerConnection = activeStation.SplitManager
			End If

			If SharedWebServiceHost IsNot Nothing Then
				SharedWebServiceHost.StationId = stationId
				SharedWebServiceHost.Qae = activeStation?.Qae
			End If

			If SmartInfoEngines IsNot Nothing Then
				For Each smartInfoEngine As SmartInfoEngine In SmartInfoEngines.Engines.Values
					If smartInfoEngine IsNot Nothing Then
						smartInfoEngine.StationId = stationId
					End If
				Next
			End If

		End If
	End Sub

	''' <summary>
	''' Negative ids are ignored. An id that is not present skips removal, but the empty-dictionary
	''' reset below still runs.
	''' </summary>
	Friend Sub RemoveActiveStation(stationId As Integer)
		If stationId < 0 Then
			Exit Sub
		End If

		If ActiveStations.ContainsKey(stationId) Then
			Try
				' Removal errors are swallowed so the reset check still takes place.
				ActiveStations.Remove(stationId)
			Catch ex As Exception
			End Try
		End If

		' Targets are reset to 0 only when no station remains. Removing one of several leaves them
		' on the station set when the first one was added.
		If ActiveStations.Count = 0 Then
			If Favourites IsNot Nothing Then
				Favourites.StationId = 0
				Favourites.SplitManagerConnection = Nothing
			End If

			If SharedWebServiceHost IsNot Nothing Then
				With SharedWebServiceHost
					.Qae = Nothing
					.StationId = 0
				End With
			End If

			If SmartInfoEngines IsNot Nothing Then
				For Each smartInfoEngine As SmartInfoEngine In SmartInfoEngines.Engines.Values
					If smartInfoEngine IsNot Nothing Then
						smartInfoEngine.StationId = 0
					End If
				Next
			End If
		End If
	End Sub

	Private _IsSelectingStationProcessActive As Boolean
	Public Property IsSelectingStationProcessActive As Boolean
		Get
			Return _IsSelectingStationProcessActive
		End Get
		Set(value As Boolean)
			' Exits early on an unchanged value so bindings are not notified needlessly.
			If _IsSelectingStationProcessActive.Equals(value) Then Exit Property
			_IsSelectingStationProcessActive = value
			NotifyPropertyChanged("IsSelectingStationProcessActive")
		End Set
	End Property

#End Region

#Region "My.ActiveTiles Code"

	''' <summary>Holds panels that should be notified when a global event happens (e.g. when a new item is added to the favourites directory in "Favourites"</summary>
	Friend ReadOnly Property ActiveTiles As List(Of IViewTile)
		Get
			Return _ActiveTiles
		End Get
	End Property

	''' <summary>
	''' Select is an identity projection. The result is the first tile of type T in list order, or
	''' Nothing.
	''' </summary>
	Friend Function GetFirstViewTileOfType(Of T)() As T
		Return _ActiveTiles.Where(Function(p) TypeOf p Is T).Select(Function(p) p).FirstOrDefault
	End Function

	''' <summary>
	''' A negative stationId behaves like the overload without an id. Otherwise tiles of type T are
	''' matched on StationId through IViewTileStation, which DirectCast requires them to implement.
	''' </summary>
	Friend Function GetFirstViewTileOfType(Of T)(stationId As Integer) As T
		If stationId < 0 Then
			Return _ActiveTiles.Where(Function(p) TypeOf p Is T).Select(Function(p) p).FirstOrDefault
		Else
			Dim all = GetAllViewTilesOfType(Of T)()
			If all Is Nothing Or all.Count = 0 Then
				Return Nothing
			Else
				Return all.Where(Function(p) DirectCast(p, IViewTileStation).StationId = stationId).FirstOrDefault
			End If

		End If
	End Function

	''' <summary>
	''' Returns a new list, so later changes to ActiveTiles do not alter a list already returned.
	''' </summary>
	Friend Function GetAllViewTilesOfType(Of T)() As List(Of IViewTile)
		Return _ActiveTiles.Where(Function(p) TypeOf p Is T).Select(Function(p) p).ToList
	End Function

	Private _DirectoryDatabase As DirectoryDatabase

	''' <summary>Holds the Directory DB file, once opened.</summary>
	Friend Property DirectoryDatabase As DirectoryDatabase
		Get
			Return _DirectoryDatabase
		End Get
		Set(value As DirectoryDatabase)
			_DirectoryDatabase = value
		End Set
	End Property

#End Region


#Region "My.User Code"

	''' <summary>
	''' A new user is also pushed into the open database so both hold the same user.
	''' </summary>
	Friend Property CurrentUser As MyriadUser
		Get
			Return _CurrentUser
		End Get
		Set(value As MyriadUser)
			If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
				_CurrentUser = value
				If MyriadDatabase IsNot Nothing Then MyriadDatabase.CurrentUser = CurrentUser
				NotifyPropertyChanged("CurrentUser")
			End If
		End Set
	End Property

	Private _IsLoginProcessActive As Boolean

	''' <summary>
	''' Return TRUE if the application is busy in the process of logging in; used to prevent UI features running or being initiated until login is complete.
	''' </summary>
	Public Property IsLoginProcessActive As Boolean
		Get
			Return _IsLoginProcessActive
		End Get
		Friend Set(value As Boolean)
			If _IsLoginProcessActive.Equals(value) Then Exit Property
			_IsLoginProcessActive = value
			NotifyPropertyChanged("IsLoginProcessActive")
		End Set
	End Property


	''' <summary>
	''' Synchronous wrapper that passes Nothing as the middle argument of PromptForLoginAsync and
	''' discards any result.
	''' </summary>
	Friend Sub PromptForLogin(reason As LoginReasonEnum, silentMode As Boolean)
		PromptForLoginAsync(reason, Nothing, silentMode)
	End Sub

#End Region

#Region "Streaming Code"

	Private _PadMediaListPlayer As MediaListPlayer
	Public Property PadMediaListPlayer As MediaListPlayer
		Get
			Return _PadMediaListPlayer
		End Get
		Private Set(value As MediaListPlayer)
			' Unlike most setters here, this one raises no PropertyChanged.
			If _PadMediaListPlayer Is Nothing OrElse Not _PadMediaListPlayer.Equals(value) Then
				_PadMediaListPlayer = value
			End If
		End Set
	End Property

#End Region

#Region "Preference Code"
	Private _MediaReportWindowPreferences As MediaLibraryTilePreferences
	Public Property MediaReportWindowPreferences As MediaLibraryTilePreferences
		Get
			Return _MediaReportWindowPreferences
		End Get
		Set(value As MediaLibraryTilePreferences)
			If _MediaReportWindowPreferences Is Nothing OrElse Not _MediaReportWindowPreferences.Equals(value) Then
				_MediaReportWindowPreferences = value
				NotifyPropertyChanged("MediaReportWindowPreferences")
			End If
		End Set
	End Property

	Private _ReplicateMediaWindowLibraryPreferences As MediaLibraryTilePreferences
	Public Property ReplicateMediaWindowLibraryPreferences As MediaLibraryTilePreferences
		Get
			Return _ReplicateMediaWindowLibraryPreferences
		End Get
		Set(value As MediaLibraryTilePreferences)
			If _ReplicateMediaWindowLibraryPreferences Is Nothing OrElse Not _ReplicateMediaWindowLibraryPreferences.Equals(value) Then
				_ReplicateMediaWindowLibraryPreferences = value
				NotifyPropertyChanged("ReplicateMediaWindowLibraryPreferences")
			End If
		End Set
	End Property

#End Region

#Region "Membership Code"

	''' <summary>
	''' Returns False when the item or the database is missing, or when the write fails. Otherwise
	''' it may set an automatic extro, retitles default recordings, saves the item, clears temporary
	''' flags, logs and broadcasts.
	''' </summary>
	Friend Shared Function MediaItemRecorded(item As MediaItem) As Boolean
		DebugEnterMethod()
		If item Is Nothing Then
			DebugExitMethod("no media item")
			Return False
		End If

		If My.Application.MyriadDatabase Is Nothing Then
			DebugExitMethod("No Myriad database open")
			Return False
		End If

		With My.Application.MyriadDatabase
			With item
				' The extro scan runs only for items that are not themselves extros and only when
				' AutoExtroRecordings is enabled in the database media settings.
				If Not .ItemType = MediaItemTypes.Extro AndAlso My.Application.MyriadDatabase.DatabaseSettings.Media.AutoExtroRecordings Then
					Dim autoExtroStart As TimeSpan
					Dim progressDialog As View.ProgressCancelWindow = Nothing
					DebugAppend("Scanning for extro")
					' A progress window is shown only for recordings over 30 minutes.
					' Dispatcher.Invoke is synchronous, so progressDialog is assigned before the
					' handler is attached below.
					If .TotalLength > TimeSpan.FromMinutes(30) Then
						Application.Current.Dispatcher.Invoke(Sub()
																  progressDialog = New View.ProgressCancelWindow
																  Dim headerText As String = Localisation.My.Resources.GeneralResources.SearchingForAnExtro
																  progressDialog.Title = headerText
																  progressDialog.PrimaryCodeTitle = GetApplicationTitle
																  progressDialog.PrimaryProgressMessage = headerText
																  progressDialog.PrimaryIndeterminate = True
																  progressDialog.SecondaryProgressMessage = Localisation.My.Resources.GeneralResources.ThisMayTakeSomeTime
																  progressDialog.SecondaryIndeterminate = True
																  progressDialog.HasCancelButton = False

																  progressDialog.Show()
															  End Sub)
					End If
					' Scan errors are swallowed, so the recording is still saved without an
					' automatic extro.
					Try
						Using mediaCopy As New CopyAudioFileNAudio
							If progressDialog IsNot Nothing Then
								' Scan progress is routed to the window only when one was created.
								AddHandler mediaCopy.ScanAudioProgressEvent, New GaldeLio.Multimedia6.CopyAudioFileBase.ScanAudioProgressEventEventHandler(AddressOf progressDialog.OnAudioScanProgress)
							End If
							' autoExtroStart is filled in by the scan. A user cancel or any result
							' other than Successful leaves Extro unchanged.
							Try
							' 20168-12-10 This will default to HALF the length of the recording IF no settings are passed through (this prevents the critical error)
							Select Case mediaCopy.AutoFindExtroBydB(.MediaLocation, .MediaLength.End, My.Application.MyriadDatabase.DatabaseSettings.Media.AutoExtroThresholddB, .Levels?.CustomGaindB, autoExtroStart)
								Case CopyResultEnum.UserCancelled

								Case CopyResultEnum.Successful
									' A zero or negative start is not applied, so the item keeps
									' its existing extro point.
									If autoExtroStart > TimeSpan.Zero Then
										.Extro.Start = autoExtroStart
									End If
							End Select
							Finally
							' Runs even if the scan throws, so the handler is detached and the
							' window is closed in every case.
							If progressDialog IsNot Nothing Then
								RemoveHandler mediaCopy.ScanAudioProgressEvent, New GaldeLio.Multimedia6.CopyAudioFileBase.ScanAudioProgressEventEventHandler(AddressOf progressDialog.OnAudioScanProgress)
								Application.Current.Dispatcher.Invoke(Sub()
																		  progressDialog.DialogResult = True
																		  progressDialog.Close()
																	  End Sub)
							End If
							End Try

						End Using
					Catch ex As Exception

					End Try

				End If
				' Exact, case-sensitive match. A matching title is replaced with the current local
				' time in short "g" format and the default colours.
				If .ItemTitle.Equals("Recording") Then
					' Record the rec date
					.ItemTitle = String.Format(Localisation.My.Resources.GeneralResources.Recorded0Text, DateTime.Now.ToString("g"))
					.UseCustomColors = False
					.BackColor = MediaItem.DefaultBackColor
				End If


				' The history entry is written separately below, so the write itself logs no
				' event. Message boxes are further suppressed when the application suppresses them
				' globally.
				Dim writeFlags As MyriadMedia.WriteMediaItemFlags = MyriadMedia.WriteMediaItemFlags.DoNotLogEvent Or MyriadMedia.WriteMediaItemFlags.SuppressDuplicateFileMessageBoxes
				If My.Application.SuppressApplicationMessageBoxes Then
					writeFlags = writeFlags Or MyriadMedia.WriteMediaItemFlags.SuppressAllMessageBoxes
				End If

				' 2016-11-10 Clear any item status error flags before saving. They have already been reported to the user and serve no point in being stored in this case
				.ItemStatus = 0

				' On a successful write, audio and voicetracking files lose the temporary
				' attribute, as does their peak file when a peak filename is returned.
				If My.Application.MyriadDatabase.Media.WriteItem(item, MediaItemAdditionalInfoEnum.All, writeFlags) Then
					' Clear the temporary file flag if it exists
					Select Case .ContentType
						Case MediaContentTypesEnum.Audio, MediaContentTypesEnum.Voicetracking
							GeneralEx.ClearTemporaryFileAttribute(.MediaLocation)
							Dim peakFilename As String = GaldeLio.Multimedia6.PeakFile.GetPeakFilename(.MediaLocation)
							If peakFilename > "" Then
								GeneralEx.ClearTemporaryFileAttribute(peakFilename)
							End If
					End Select

					My.Application.MyriadDatabase.Media.LogActionToHistory(SecurityLogging.MediaWallEventIdsEnum.Record, item.MediaId, "", "", DirectoryEventStatusEnum.Success)

					' Send notification that the media is available (unless this is silent mode)
					Dim notification As New EventNotificationStructure(EventNotificationStructure.SourceEnum.MediaWallClient, New RecordingSavedNotificationMessage(item.MediaId))
					' Broadcasts the saved media id so other clients and tiles can pick up the new
					' recording.
					My.Application.EventNotifier.SendNotification(notification)

					DebugExitMethod("Success")
					Return True
				Else
					DebugExitMethod("Failed to write item")
					Return False
				End If
			End With
		End With
	End Function

#End Region

	Public ReadOnly Property EventNotifier As EventNotifier
		Get
			Return _EventNotifier
		End Get
	End Property

	''' <summary>
	''' Forwards notifications raised by view tiles to the application-wide notifier.
	''' </summary>
	Private Sub SendEventNotificationHandler(sender As IViewTileNotification, notification As EventNotificationStructure)
		EventNotifier.SendNotification(notification)
	End Sub
End Class
