' Holds the settings for connecting to a DHD mixer: a host, a port, and two lists of channel
' identifiers, one for microphone channels and one for playout channels. Changing Host or Port
' raises PropertyChanged, but replacing a list does not. The constructor fills in default
' identifiers. Before deserialization both lists are emptied, so stored identifiers replace the
' defaults instead of being added after them.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.MyriadPlayoutCore6
Imports Newtonsoft.Json

Namespace Mixers.DHD
Public Class DHDConnectionSettings
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	Private _Host As String
	Public Property Host As String
		Get
			Return _Host
		End Get
		Set(value As String)
			' A Nothing host always takes the new value and notifies, even when that value is also
			' Nothing. Equals compares case-sensitively.
			If _Host Is Nothing OrElse Not _Host.Equals(value) Then
				_Host = value
				NotifyPropertyChanged("Host")
			End If
		End Set
	End Property

	''' <summary>
	''' With IgnoreAndPopulate, a port of 9000 is left out of the JSON, and a missing port reads
	''' back as 9000.
	''' </summary>
	Private _Port As Integer = 9000
	''' <summary>
	''' 'Should be 9000
	''' </summary>
	<Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
	<DefaultValue(9000)>
	Public Property Port As Integer
		Get
			Return _Port
		End Get
		Set(value As Integer)
			If Not _Port.Equals(value) Then
				_Port = value
				NotifyPropertyChanged("Port")
			End If
		End Set
	End Property


	Private _MyriadChannelIdentifiers As List(Of MixerChannelIdentifier)
	Public Property MyriadChannelIdentifiers As List(Of MixerChannelIdentifier)
		Get
			Return _MyriadChannelIdentifiers
		End Get
		Set(value As List(Of MixerChannelIdentifier))
			' No change notification is raised, and Nothing is accepted.
			_MyriadChannelIdentifiers = value
		End Set
	End Property

	Private _MicChannelIdentifiers As List(Of MixerChannelIdentifier)
	Public Property MicChannelIdentifiers As List(Of MixerChannelIdentifier)
		Get
			Return _MicChannelIdentifiers
		End Get
		Set(value As List(Of MixerChannelIdentifier))
			_MicChannelIdentifiers = value
		End Set
	End Property

	Public Sub New()
		MyriadChannelIdentifiers = New List(Of MixerChannelIdentifier)
		MicChannelIdentifiers = New List(Of MixerChannelIdentifier)
		' Default mic channels are "Channel 1" and "Channel 2". The default playout channels
		' follow on the next statement.
		MicChannelIdentifiers.AddRange(New String() {"Channel 1", "Channel 2"}.Select(Function(s As String) New MixerChannelIdentifier(s)))

		MyriadChannelIdentifiers.AddRange(New String() {"Channel 35", "Channel 36", "Channel 37", "Channel 38"}.Select(Function(s As String) New MixerChannelIdentifier(s)))
	End Sub

	<OnDeserializing()>
	Private Sub OnDeserializingMethod(context As StreamingContext)
		' Both lists must exist here; the constructor always creates them before the deserializer
		' fills them.
		MicChannelIdentifiers.Clear()
		MyriadChannelIdentifiers.Clear()
	End Sub
End Class
End Namespace
