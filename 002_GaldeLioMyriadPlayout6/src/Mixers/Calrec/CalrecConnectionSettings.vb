' Holds the host, port and two lists of mixer channel identifiers for a Calrec connection, and
' raises PropertyChanged when Host or Port actually change. The constructor fills both lists with
' default identifiers. A deserialization hook empties the lists first, so stored lists replace
' those defaults rather than adding to them.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace Mixers.Calrec
Public Class CalrecConnectionSettings
    Implements INotifyPropertyChanged
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _Host As String
    Public Property Host As String
        Get
            Return _Host
        End Get
        Set(value As String)
            ' When _Host is Nothing, the assignment and notification always happen, even if value
            ' is also Nothing.
            If Not (_Host IsNot Nothing AndAlso _Host.Equals(value)) Then
                _Host = value
                NotifyPropertyChanged("Host")
            End If

        End Set
    End Property

    Public Sub New()
        MicChannelIdentifiers.AddRange({"0", "1", "2"}.Select(Function(s) New MixerChannelIdentifier(s)))
        MyriadChannelIdentifiers.AddRange({"6", "7", "8", "9"}.Select(Function(s) New MixerChannelIdentifier(s)))
    End Sub

    <OnDeserializing>
    Private Sub OnDeserializingMethod(context As StreamingContext)
        ' Json.NET reuses existing lists by default and appends to them, so without this clearing
        ' the constructor's defaults would be kept alongside the stored entries.
        MicChannelIdentifiers.Clear()
        MyriadChannelIdentifiers.Clear()
    End Sub

    Private _Port As Integer = 5555
    ''' <summary>
    ''' With IgnoreAndPopulate, a port of 5555 is left out of written JSON, and a missing port reads
    ''' back as 5555.
    ''' </summary>
    <DefaultValue(5555)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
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

    Private _MyriadChannelIdentifiers As New List(Of MixerChannelIdentifier)
    Public Property MyriadChannelIdentifiers As List(Of MixerChannelIdentifier)
        Get
            Return _MyriadChannelIdentifiers
        End Get
        Set(value As List(Of MixerChannelIdentifier))
            ' Replacing either list raises no PropertyChanged.
            _MyriadChannelIdentifiers = value
        End Set
    End Property

    Private _MicChannelIdentifiers As New List(Of MixerChannelIdentifier)
    Public Property MicChannelIdentifiers As List(Of MixerChannelIdentifier)
        Get
            Return _MicChannelIdentifiers
        End Get
        Set(value As List(Of MixerChannelIdentifier))
            _MicChannelIdentifiers = value
        End Set
    End Property

End Class
End Namespace
