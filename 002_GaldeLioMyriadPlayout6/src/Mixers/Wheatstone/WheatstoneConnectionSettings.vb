' Holds the Wheatstone connection settings: host and port, one SlioChannelSettings entry per
' player, and single SLIO numbers for log go, dump, running, stopped and on-air control. Every
' setter compares against the backing field and raises PropertyChanged only on a change, so a
' bound UI or a saver can react to edits. Host and Port use DefaultValue with IgnoreAndPopulate,
' so Json.NET omits them when they equal their defaults and restores the defaults when they are
' missing. SetSlioChannelsToDefaults builds a four-player list through the SlioChannels setter, so
' that change is announced too.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Newtonsoft.Json


Namespace Mixers.Wheatstone
#Region "Wheatstone Mixer"

  ''' <summary>
  ''' Connection to the mixer
  ''' </summary>
  Public Class WheatstoneConnectionSettings
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _Host As String = "192.168.87.101"
    ''' <summary>
    ''' Get or sets the IP/hostname of the Wheatstone box
    ''' </summary>
    <DefaultValue("192.168.87.101")> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Host As String
      Get
        Return _Host
      End Get

      Set
        ' If the field is Nothing, any assignment notifies; otherwise String.Equals is
        ' case-sensitive, so a host differing only in letter case still counts as a change.
        If _Host Is Nothing OrElse Not _Host.Equals(value) Then
          _Host = Value
          NotifyPropertyChanged(NameOf(Host))
        End If
      End Set
    End Property

    Sub New()
    End Sub

    <OnDeserializing()> Private Sub OnDeserializingMethod(ByVal context As StreamingContext)
    End Sub

    ''' <summary>
    ''' The field initialiser matches the DefaultValue attribute, so a new object and one read from
    ''' JSON without a port both start with the same value.
    ''' </summary>
    Private _Port As Integer = 55776
    <DefaultValue(55776)> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Port As Integer
      Get
        Return _Port
      End Get

      Set
        If Not _Port.Equals(Value) Then
          _Port = Value
          NotifyPropertyChanged(NameOf(Port))
        End If
      End Set
    End Property

    Private _SlioChannels As List(Of SlioChannelSettings)
    Public Property SlioChannels As List(Of SlioChannelSettings)
      Get
        ' Creates the list on first read, so callers always get a list, even after the property
        ' has been set to Nothing.
        If _SlioChannels Is Nothing Then
          _SlioChannels = New List(Of SlioChannelSettings)
        End If
        Return _SlioChannels
      End Get
      Set(ByVal value As List(Of SlioChannelSettings))
        ' List does not override Equals, so this compares references: any other list instance
        ' notifies, while adding to or removing from the current list raises no event.
        If _SlioChannels Is Nothing OrElse Not _SlioChannels.Equals(value) Then
          _SlioChannels = value
          NotifyPropertyChanged(NameOf(SlioChannels))
        End If
      End Set
    End Property

    Private _LogGoSlioNumber As Integer
    ''' <summary>
    ''' These log and control numbers have no DefaultValue attribute and start at 0, the value
    ''' SlioChannelSettings treats as unassigned.
    ''' </summary>
    Public Property LogGoSlioNumber As Integer
      Get
        Return _LogGoSlioNumber
      End Get
      Set(ByVal value As Integer)
        If Not _LogGoSlioNumber.Equals(value) Then
          _LogGoSlioNumber = Value
          NotifyPropertyChanged(NameOf(LogGoSlioNumber))
        End If
      End Set
    End Property
    Private _LogDumpSlioNumber As Integer
    Public Property LogDumpSlioNumber As Integer
      Get
        Return _LogDumpSlioNumber
      End Get
      Set(ByVal value As Integer)
        If Not _LogDumpSlioNumber.Equals(value) Then
          _LogDumpSlioNumber = Value
          NotifyPropertyChanged(NameOf(LogDumpSlioNumber))
        End If
      End Set
    End Property
    Private _LogIsRunningSlioNumber As Integer
    Public Property LogIsRunningSlioNumber As Integer
      Get
        Return _LogIsRunningSlioNumber
      End Get
      Set(ByVal value As Integer)
        If Not _LogIsRunningSlioNumber.Equals(value) Then
          _LogIsRunningSlioNumber = Value
          NotifyPropertyChanged(NameOf(LogIsRunningSlioNumber))
        End If
      End Set
    End Property
    Private _LogIsStoppedSlioNumber As Integer
    Public Property LogIsStoppedSlioNumber As Integer
      Get
        Return _LogIsStoppedSlioNumber
      End Get
      Set(ByVal value As Integer)
        If Not _LogIsStoppedSlioNumber.Equals(value) Then
          _LogIsStoppedSlioNumber = Value
          NotifyPropertyChanged(NameOf(LogIsStoppedSlioNumber))
        End If
      End Set
    End Property
    Private _RequestOnAirControlSlioNumber As Integer
    Public Property RequestOnAirControlSlioNumber As Integer
      Get
        Return _RequestOnAirControlSlioNumber
      End Get
      Set(ByVal value As Integer)
        If Not _RequestOnAirControlSlioNumber.Equals(value) Then
          _RequestOnAirControlSlioNumber = Value
          NotifyPropertyChanged(NameOf(RequestOnAirControlSlioNumber))
        End If
      End Set
    End Property
    Private _IsOnAirControllerSlioNumber As Integer
    Public Property IsOnAirControllerSlioNumber As Integer
      Get
        Return _IsOnAirControllerSlioNumber
      End Get
      Set(ByVal value As Integer)
        If Not _IsOnAirControllerSlioNumber.Equals(value) Then
          _IsOnAirControllerSlioNumber = Value
          NotifyPropertyChanged(NameOf(IsOnAirControllerSlioNumber))
        End If
      End Set
    End Property

    ''' <summary>
    ''' Player i gets five consecutive numbers starting at 5(i-1)+1, in the order on, off, start,
    ''' stop, preview; player 1 gets 1 to 5 and player 4 gets 16 to 20.
    ''' </summary>
    Public Sub SetSlioChannelsToDefaults()
      Dim list = New List(Of SlioChannelSettings)
      For i = 1 To 4
        list.Add(New SlioChannelSettings With {
                 .PlayerNumber = i,
                 .OnStatusSlio = 1 + (i - 1) * 5,
                 .OffStatusSlio = 2 + (i - 1) * 5,
                 .StartActionSlio = 3 + (i - 1) * 5,
                 .StopActionSlio = 4 + (i - 1) * 5,
                 .PreviewActionSlio = 5 + (i - 1) * 5
                 })
      Next
      ' Replaces the whole list instead of changing it in place, so the reference check in the
      ' setter fires PropertyChanged, while code still holding the old list keeps the old entries.
      SlioChannels = list
    End Sub

  End Class

#End Region

End Namespace
