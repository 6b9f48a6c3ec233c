' Keeps station hardware and linked services in step with the audio engine. Mode changes, item
' promotions, completions and position ticks all lead to UpdateQaeCurrentItemStatus, which sets
' the QaeController-assigned hardware lines and status display lines through
' SetQaeHardwareLineStatesAsync. The mode handler and the status method share
' _LastQaeItemReference and _LastQaeItemCurrentSection, so frequent position ticks only push line
' states when the item or its section changes. Split player events are passed on to the web
' service host, and the property setters raise change notifications only when the value differs.
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.AutoPlayer
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayout6.Connections
Imports System.ComponentModel

Partial Public Class ActiveStationInfo
	Implements INotifyPropertyChanged

	''' <summary>
	''' The engine's running state is saved locally only while Azure storage is not connected.
	''' </summary>
	Private Sub _Qae_ModeChangedEvent(sender As QnxtAudioEngine, e As QnxtAudioEngine.ModeChangedEventArgs) Handles _Qae.ModeChangedEvent
		If Not AzureMethods.AzureStorage.IsConnected Then
			PlayoutSettingsCore.SetLastQaeWasRunning(LocationInfo.SoftwareTypeEnum.Playout, sender.QaeState.IsRunning)
		End If

		If _OnAir IsNot Nothing Then
			With _OnAir
				.CurrentQaeMode = e.NewMode
				' Only a controller connection copies the new mode to its current controller and
				' renews its registration.
				If .IsController Then
					If .CurrentController IsNot Nothing Then
						.CurrentController.OnAirControllerQaeMode = e.NewMode
					End If
					.RenewRegistration()
				End If
			End With
		End If

		If _MixerInterface IsNot Nothing Then
			_MixerInterface.CurrentQaeMode = e.NewMode
		End If

		If _HardwareManager IsNot Nothing Then

			' Assignments are gathered afresh on every mode change, and so are the matching status
			' display lines from every other device.
			Dim _QaeControllerLineAssignments As List(Of HardwareManagerBase.LineAssignment) = (From l In _HardwareManager.LineAssignments Where l.Assignment.AssignmentType = HardwareManagerBase.LineAssignmentTypeEnum.QaeController Select l).ToList()

			Dim _StatusDisplayLines As New List(Of OtherDeviceBase.StatusDisplayLine)()
			For Each o As OtherDeviceBase In _HardwareManager.OtherDevices
				_StatusDisplayLines.AddRange((From l In o.StatusDisplayLines Where l.Assignment.AssignmentType = HardwareManagerBase.LineAssignmentTypeEnum.QaeController Select l).ToList())
			Next

			' The three mode lines are exclusive. For example, Auto gives Off idle, Auto busy and
			' Manual idle, while Event or Until gives Off idle, Auto idle and Manual busy.
			SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeModeOff, If(e.NewMode = DbCoreShared.QaeModeEnum.stop, HardCoreClient6.HardwareLineStateEnum.IdleState, HardCoreClient6.HardwareLineStateEnum.BusyState))
			SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeModeAuto, If(e.NewMode = DbCoreShared.QaeModeEnum.Auto, HardCoreClient6.HardwareLineStateEnum.BusyState, HardCoreClient6.HardwareLineStateEnum.IdleState))
			SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeModeManual, If(e.NewMode = DbCoreShared.QaeModeEnum.Event Or e.NewMode = DbCoreShared.QaeModeEnum.Until, HardCoreClient6.HardwareLineStateEnum.BusyState, HardCoreClient6.HardwareLineStateEnum.IdleState))

			___BRDebug.Append($"ActiveStationInfo.ModeChanged: {e.NewMode}", DebugMode.Info, DebugIndent.None)

			' On stop, all four status lines go idle and the tracking fields are reset to -1 and
			' None. After a restart, the first item then counts as changed even without a forced
			' update.
			If e.NewMode = DbCoreShared.QaeModeEnum.stop Then
				SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusStop, HardCoreClient6.HardwareLineStateEnum.IdleState)
				SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusOpen, HardCoreClient6.HardwareLineStateEnum.IdleState)
				SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusClose, HardCoreClient6.HardwareLineStateEnum.IdleState)
				SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusPostExtro, HardCoreClient6.HardwareLineStateEnum.IdleState)
				_LastQaeItemReference = -1
				_LastQaeItemCurrentSection = MyriadMediaEngineCore6.MediaPlayerState.CurrentSectionEnum.None
			Else
				' In any other mode, the top active item is replayed with a forced update so the
				' status lines match the new mode at once. A missing item list yields Nothing,
				' which the status method ignores.
				UpdateQaeCurrentItemStatus(sender, sender.ActiveItems?.QaeItems?.FirstOrDefault(), True)
			End If
		End If
	End Sub

	''' <summary>
	''' Position ticks pass forceUpdate False. Lines are then rewritten only when the log reference
	''' or the current section differs from the last one seen.
	''' </summary>
	Private Sub _Qae_CurrentItemPositionChanged(sender As QaeBaseItem, e As QaeBase.QaeItemPositionUpdate) Handles _Qae.CurrentItemPositionChanged
		If sender?.LogItem IsNot Nothing Then
			UpdateQaeCurrentItemStatus(_Qae, sender, False)
		End If
	End Sub

	Private Sub _Qae_ActiveItemPromotedEvent(sender As QnxtAudioEngine, e As QaeBase.QaeItemEventArgs) Handles _Qae.ActiveItemPromotedEvent
		UpdateQaeCurrentItemStatus(sender, e.Item, True)
	End Sub

	''' <summary>
	''' The status is refreshed first. Now-playing information is sent only if the completed item is
	''' still the top active item and belongs to the Main chain.
	''' </summary>
	Private Sub _Qae_ItemCompletedEvent(sender As QnxtAudioEngine, e As QaeBase.QaeItemEventArgs) Handles _Qae.ItemCompletedEvent
		UpdateQaeCurrentItemStatus(sender, e.Item, True)

		Dim _CurrentTopItem As QaeBaseItem = sender.ActiveItems.QaeItems.FirstOrDefault()
		If _CurrentTopItem?.LogItem IsNot Nothing AndAlso _CurrentTopItem.LogItem.Reference = e.Item.LogItem?.Reference Then
			' HasChainType is checked first so that ChainType is read only when the item carries
			' one.
			If e.Item.HasChainType AndAlso e.Item.LogItem.ChainType = LogItemChainTypeEnum.Main Then Call sender.UpdateNowPlayingInformationAsync(True, False, QnxtAudioEngine.UpdateReasonEnum.ItemComplete)
		End If
	End Sub

	''' <summary>
	''' Maps an item's progress onto the QaeStatus lines. It does nothing when the item, its log
	''' item or the hardware manager is Nothing. Otherwise it records the item as last seen before
	''' choosing line states.
	''' </summary>
	Private Sub UpdateQaeCurrentItemStatus(qae As MyriadPlayoutCore6.QaeBase, item As MyriadPlayoutCore6.QaeBaseItem, forceUpdate As Boolean)

		If item IsNot Nothing AndAlso item.LogItem IsNot Nothing AndAlso _HardwareManager IsNot Nothing Then
			With item
				' Change detection: if the tick's reference 42 and section Audio1 equal the stored
				' values, it is skipped. When the section moves to PostExtro, or the reference
				' changes, the lines are rewritten.
				If forceUpdate OrElse item.LogItem.Reference <> _LastQaeItemReference OrElse item.CurrentSection <> _LastQaeItemCurrentSection Then
					_LastQaeItemReference = .LogItem.Reference
					_LastQaeItemCurrentSection = .CurrentSection

					Dim _QaeControllerLineAssignments As List(Of HardwareManagerBase.LineAssignment) = (From l In _HardwareManager.LineAssignments Where l.Assignment.AssignmentType = HardwareManagerBase.LineAssignmentTypeEnum.QaeController Select l).ToList()

					Dim _StatusDisplayLines As New List(Of OtherDeviceBase.StatusDisplayLine)()
					For Each o As OtherDeviceBase In _HardwareManager.OtherDevices
						_StatusDisplayLines.AddRange((From l In o.StatusDisplayLines Where l.Assignment.AssignmentType = HardwareManagerBase.LineAssignmentTypeEnum.QaeController Select l).ToList())
					Next

					' In Auto mode on the Main chain, only a completed item changes lines: Stop
					' busy, Open fadeout, Close busy, PostExtro idle. A running item leaves them
					' as they are.
					If qae.QaeState.Mode = DbCoreShared.QaeModeEnum.Auto AndAlso item.LogItem.ChainType = LogItemChainTypeEnum.Main Then
						If item.IsCompleted Then
							___BRDebug.Append("ActiveStationInfo.QaeStatus: Item is Completed", DebugMode.Info, DebugIndent.None)
							SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusStop, HardCoreClient6.HardwareLineStateEnum.BusyState)
							SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusOpen, HardCoreClient6.HardwareLineStateEnum.FadeoutState)
							SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusClose, HardCoreClient6.HardwareLineStateEnum.BusyState)
							SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusPostExtro, HardCoreClient6.HardwareLineStateEnum.IdleState)
						End If
					Else
						' In any other mode or chain, nothing is written until the item has
						' started.
						If item.HasStarted >= 1 Then

							' _LastQaeItemCurrentSection has just been set from this item, so this
							' tests the item's current section.
							If _LastQaeItemCurrentSection = MyriadMediaEngineCore6.MediaPlayerState.CurrentSectionEnum.PostExtro Then
								___BRDebug.Append("ActiveStationInfo.QaeStatus: Item is PostExtro", DebugMode.Info, DebugIndent.None)
								SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusStop, HardCoreClient6.HardwareLineStateEnum.IdleState)
								SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusOpen, HardCoreClient6.HardwareLineStateEnum.IdleState)
								SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusClose, HardCoreClient6.HardwareLineStateEnum.PlayingState)
							Else
								___BRDebug.Append("ActiveStationInfo.QaeStatus: Item is NOT PostExtro", DebugMode.Info, DebugIndent.None)
								SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusStop, HardCoreClient6.HardwareLineStateEnum.IdleState)
								SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusOpen, HardCoreClient6.HardwareLineStateEnum.IdleState)
								SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusClose, HardCoreClient6.HardwareLineStateEnum.IdleState)
							End If

							' PostExtro line: Audio1 or Audio2 gives playing, PostExtro gives
							' idle, and any other section, such as None, gives busy.
							Dim _PostExtroStatus As HardCoreClient6.HardwareLineStateEnum = HardCoreClient6.HardwareLineStateEnum.IdleState
							Select Case _LastQaeItemCurrentSection
								Case MyriadMediaEngineCore6.MediaPlayerState.CurrentSectionEnum.Audio1, MyriadMediaEngineCore6.MediaPlayerState.CurrentSectionEnum.Audio2
									_PostExtroStatus = HardCoreClient6.HardwareLineStateEnum.PlayingState
								Case MyriadMediaEngineCore6.MediaPlayerState.CurrentSectionEnum.PostExtro
									_PostExtroStatus = HardCoreClient6.HardwareLineStateEnum.IdleState
								Case Else
									_PostExtroStatus = HardCoreClient6.HardwareLineStateEnum.BusyState
							End Select

							SetQaeHardwareLineStatesAsync(_QaeControllerLineAssignments, _StatusDisplayLines, Hardware.QaeStatus.DisplayEnum.QaeStatusPostExtro, _PostExtroStatus)
						End If
					End If
				End If
			End With
		End If
	End Sub

#Region "Middle-Ground Between QNXT and AutoPlayer"
	''' <summary>
	''' Notifies only on change. While the field is Nothing, any assignment notifies, even one of
	''' Nothing.
	''' </summary>
	Public Property AutoPlayerContext() As AutoPlayerContext
		Get
			Return _AutoPlayerContext
		End Get
		Set
			If _AutoPlayerContext Is Nothing OrElse Not _AutoPlayerContext.Equals(Value) Then
				_AutoPlayerContext = Value
				NotifyPropertyChanged()
			End If
		End Set
	End Property

	''' <summary>
	''' Because the field is bound by Handles clauses, assigning a new player moves the split event
	''' handlers below onto it. Notification follows the same change rule as AutoPlayerContext.
	''' </summary>
	Public Property LocalSplitPlayer() As LocalSplitPlayer
		Get
			Return _LocalSplitPlayer
		End Get
		Set
			If _LocalSplitPlayer Is Nothing OrElse Not _LocalSplitPlayer.Equals(Value) Then
				_LocalSplitPlayer = Value
				NotifyPropertyChanged()
			End If
		End Set
	End Property

	''' <summary>
	''' Passes split break notifications straight to the web service host when one exists.
	''' </summary>
	Private Sub _LocalSplitPlayer_SplitAdvertBreakNotification(sender As MyriadPlayoutCore6.Splits.SplitPlayerBase, e As MyriadPlayoutCore6.Connections.MyriadNetwork.SplitBreakNotificationEventArgs) Handles _LocalSplitPlayer.SplitAdvertBreakNotification
		_WebServiceHost?.SendSplitPlayerBreakNotification(sender, e)
	End Sub

	Private Sub _LocalSplitPlayer_SplitBreakInformationUpdated(sender As MyriadPlayoutCore6.Splits.SplitPlayerBase, breaks As List(Of MyriadDatabaseCore6.AdvertBreaks.AdvertBreak)) Handles _LocalSplitPlayer.SplitBreakInformationUpdated
		If _WebServiceHost IsNot Nothing Then
			' A BreaksUpdate notification starts with Date.MinValue as its break date. That date
			' is replaced by the first break's reference time only when the list is non-empty.
			Dim _Ea As New MyriadPlayoutCore6.Connections.MyriadNetwork.SplitBreakNotificationEventArgs(MyriadPlayoutCore6.Connections.MyriadNetwork.ISplitManager.NotificationTypeEnum.BreaksUpdate, Date.MinValue)
			If breaks IsNot Nothing AndAlso breaks.Count > 0 Then
				_Ea.BreakDateUtc = breaks.First().ReferenceDateTimeUtc
			End If

			_WebServiceHost.SendSplitPlayerBreakNotification(sender, _Ea)
		End If
	End Sub

	Private Sub UpdateScheduleAheadNextCheckDue()
		' Sets the next check to the next whole UTC hour. For example, at 14:37 UTC the result is
		' today's date plus 14 hours plus 1, which is 15:00.
		_ScheduleAheadNextCheckUtc = Date.UtcNow.[Date].AddHours(Date.UtcNow.Hour).AddHours(1)
	End Sub

	Public Sub ResetScheduleAheadNextCheckDue()
		' Date.MinValue puts the due time before any current time, so the next check is due
		' straight away.
		_ScheduleAheadNextCheckUtc = Date.MinValue
	End Sub

#End Region

#Region "AutoSchedule"

	Public Property AutoScheduleStatus() As AutoScheduleStatusEnum
		Get
			Return _AutoScheduleStatus
		End Get
		Set
			' Besides the property notification, the AutoSchedule action command raises
			' CanExecuteChanged, so bound controls ask again whether it can run for the new
			' status.
			If Not _AutoScheduleStatus.Equals(Value) Then
				_AutoScheduleStatus = Value
				NotifyPropertyChanged()
				AutoScheduleActionCommand.RaiseCanExecuteChanged()
			End If
		End Set
	End Property


#End Region

End Class
