' Holds the settings for connecting to a DR Auron mixer: a host, a port, and identifiers for the
' module channels used as microphones and as playout outputs. Changing Host or Port raises
' PropertyChanged, while the list setters do not. The constructor supplies default module
' identifiers. The OnDeserializing hook clears them, so saved identifiers are not added after the
' defaults.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.MyriadPlayoutCore6
Imports Newtonsoft.Json

Namespace Mixers.DRAuron
Public Class DRAuronConnectionSettings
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
			' When _Host is Nothing, the setter always assigns and notifies, whatever the value.
			' Otherwise it compares case-sensitively.
			If _Host Is Nothing OrElse Not _Host.Equals(value) Then
				_Host = value
				NotifyPropertyChanged("Host")
			End If
		End Set
	End Property

	''' <summary>
	''' IgnoreAndPopulate leaves 9000 out of the JSON and restores 9000 when the port key is absent.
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
			' Assigning a list raises no PropertyChanged and may store Nothing.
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
		' Defaults are modules 1 to 3 for microphones and modules 6 to 9 for playout.
		MicChannelIdentifiers.AddRange(New String() {"module_1", "module_2", "module_3"}.Select(Function(s As String) New MixerChannelIdentifier(s)))

		MyriadChannelIdentifiers.AddRange(New String() {"module_6", "module_7", "module_8", "module_9"}.Select(Function(s As String) New MixerChannelIdentifier(s)))
	End Sub

	<OnDeserializing()>
	Private Sub OnDeserializingMethod(context As StreamingContext)
		' The constructor runs before this hook, so both lists are non-null when they are cleared.
		MicChannelIdentifiers.Clear()
		MyriadChannelIdentifiers.Clear()
	End Sub
End Class
End Namespace
