' Maps the Auron Ember+ tree for the Lawo EmberPlusSharp library: root "auron", with a "modules"
' collection of channels and an "amu" master holding "control" keys. Channel nodes watch their
' "level" and "active" parameters and turn changes into fader open, fader close and button calls
' on a MixerInterface. ControlKey nodes fire favourites when pressed. The public fields at the
' bottom of each class are filled in by outside code after the tree exists. Until MixerInterface
' is set, the change handlers do nothing.
Imports Lawo.EmberPlusSharp.Model
Imports GaldeLio.MyriadPlayoutCore6.MixerInterface

Namespace Mixers.DRAuron
Public Class DRAuronDeviceRoot
	Inherits Root(Of DRAuronDeviceRoot)

	<Element(Identifier:="auron")>
	Public Property Auron As DRAuronDevice
End Class

Public NotInheritable Class DRAuronDevice
	Inherits FieldNode(Of DRAuronDevice)

	<Element(Identifier:="modules")>
	Public Property Channels As CollectionNode(Of Channel)

	<Element(Identifier:="amu")>
	Public Property Master As DRAuronMasterModule
End Class

Public NotInheritable Class DRAuronMasterModule
	Inherits FieldNode(Of DRAuronMasterModule)

	<Element(Identifier:="control")>
	Public Property Control As CollectionNode(Of ControlKey)
End Class

Public NotInheritable Class ControlKey
	Inherits FieldNode(Of ControlKey)


	''' <summary>
	''' Stays Nothing until assigned externally, and while it is Nothing, presses are ignored.
	''' </summary>
	Public MixerInterface As DRAuronMixer

	Private WithEvents _State As BooleanParameter
	<Element(Identifier:="state")>
	Public Property State As BooleanParameter
		Get
			Return _State
		End Get
		Set(value As BooleanParameter)
			If _State Is Nothing OrElse Not _State.Equals(value) Then
				_State = value

			End If
		End Set
	End Property

	Public Enum BlinkModeEnum
		[Static]
		BlinkSlow
		BlinkNormal
		BlinkFast
	End Enum

	<Element(Identifier:="mode", IsOptional:=True)>
	Public Property Mode As EnumParameter(Of BlinkModeEnum)

	Public Enum ColorEnum
		Off
		Red
		Green
		Yellow
	End Enum

	<Element(Identifier:="color_on", IsOptional:=True)>
	Public Property OnColor As EnumParameter(Of ColorEnum)

	<Element(Identifier:="color_off", IsOptional:=True)>
	Public Property OffColor As EnumParameter(Of ColorEnum)


	Private Sub State_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _State.PropertyChanged


		' "And" evaluates both sides, so State.Value is read even when MixerInterface is Nothing.
		If State.Value = True And MixerInterface IsNot Nothing Then 'If button is pressed
			Dim Key As Integer = 0
			If Identifier.StartsWith("a_") Then
				Key = 0
			ElseIf Identifier.StartsWith("b_") Then
				' Keys prefixed "b_" are offset by 8 above the "a_" keys. For example, "b_3" gives
				' 8 + 3 = 11 and "a_3" gives 3. Any other prefix returns without firing.
				Key = 8
			Else
				Return
			End If

			' Only the third character is used as the digit. An identifier such as "a_" is too
			' short and fires nothing.
			If Identifier.Length >= 3 Then
				Key += CInt(Identifier.Substring(2, 1))
				MixerInterface.Favourites?.FireFavouriteByIndex(Key)
			End If
		End If

	End Sub

End Class

Public NotInheritable Class Channel
	Inherits FieldNode(Of Channel)


	Private _Label As StringParameter
	<Element(Identifier:="name")>
	Public Property Label As StringParameter
		Get
			Return _Label
		End Get
		Set(value As StringParameter)
			If _Label Is Nothing OrElse Not _Label.Equals(value) Then
				_Label = value
			End If
		End Set
	End Property


	Private WithEvents _Fader As IntegerParameter
	<Element(Identifier:="level")>
	Public Property Fader As IntegerParameter
		Get
			Return _Fader
		End Get
		Set(value As IntegerParameter)
			If _Fader Is Nothing OrElse Not _Fader.Equals(value) Then
				_Fader = value
			End If
		End Set
	End Property

	Private Sub Fader_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _Fader.PropertyChanged
		If MixerInterface IsNot Nothing Then
			UpdateFaderState()
		End If

	End Sub

	Private Sub UpdateFaderState()
		Dim newFaderState As ChannelState.FaderStateFlags = 0
		' The fader counts as open only when it is more than 20 above its minimum. A null minimum
		' counts as 0. For example, with a minimum of -1000, a value of -980 is closed and -979 is
		' open.
		If Fader.Value > Fader.Minimum.GetValueOrDefault() + 20 Then
			newFaderState = newFaderState Or ChannelState.FaderStateFlags.FaderAboveMinimum
		End If

		' In both branches, FaderLive is set exactly when Active is true.
		If IsMicChannel Then
			If Active.Value = True Then
				newFaderState = newFaderState Or ChannelState.FaderStateFlags.FaderLive
			End If
		Else
			If Active.Value = True Then
				newFaderState = newFaderState Or ChannelState.FaderStateFlags.FaderLive
			End If
		End If

		' FaderClosed is sent only when the stored state still shows the fader as open.
		If Not newFaderState.HasFlag(ChannelState.FaderStateFlags.FaderLive) AndAlso Not newFaderState.HasFlag(ChannelState.FaderStateFlags.FaderAboveMinimum) Then
			'Fader closed

			If MixerChannelState.FaderState.HasFlag(ChannelState.FaderStateFlags.FaderAboveMinimum) OrElse MixerChannelState.FaderState.HasFlag(ChannelState.FaderStateFlags.FaderLive) Then
				'Fader is currently opened

				MixerInterface.FaderClosed(MixerChannelNumber, False, False)
			End If
		Else
			'Fader opened

			If (MixerChannelState.FaderState And newFaderState) <> newFaderState Then
				'Fader is currently closed

				MixerInterface.FaderOpened(MixerChannelNumber, (Fader.Value > Fader.Minimum.GetValueOrDefault() + 20), Active.Value)

			End If

		End If

		If IsMicChannel Then
			Dim LiveNext As Boolean = False
			' MicLiveActive becomes true if any mic channel, indexed from FirstMicChannel, is
			' live. With zero mic channels it is false.
			For i As Integer = 1 To MixerInterface.NumberMicChannels
				If MixerInterface.ChannelStates(MixerInterface.FirstMicChannel + i - 1).FaderState And ChannelState.FaderStateFlags.FaderLive Then
					LiveNext = True
					Exit For
				End If
			Next
			MixerInterface.MicLiveActive = LiveNext
		End If
	End Sub

	Private WithEvents _Active As BooleanParameter
	<Element(Identifier:="active")>
	Public Property Active As BooleanParameter
		Get
			Return _Active
		End Get
		Set(value As BooleanParameter)
			If _Active Is Nothing OrElse Not _Active.Equals(value) Then
				_Active = value
			End If
		End Set
	End Property


	Private Sub Active_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles _Active.PropertyChanged
		If MixerInterface IsNot Nothing Then
			___BRDebug.Append($"DRAuron:Channel_ON_PropertyChanged.{_Active.Value}")
			' The button press is reported before the fader flags are recomputed from the new
			' Active value.
			MixerInterface.ChannelButtonPressed(MixerChannelNumber, _Active.Value)
			Call UpdateFaderState()
		End If
	End Sub

	''' <summary>
	''' These fields must be assigned externally before the handlers run; UpdateFaderState
	''' dereferences MixerChannelState without checking it.
	''' </summary>
	Public MixerChannelNumber As Integer
	Public MixerChannelState As ChannelState
	Public MixerInterface As Global.GaldeLio.MyriadPlayoutCore6.MixerInterface
	Public IsMicChannel As Boolean

End Class
End Namespace
