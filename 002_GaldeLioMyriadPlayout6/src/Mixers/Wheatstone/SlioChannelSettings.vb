' Stores the SLIO numbers for one player: two status numbers (on-air and off-air) and three action
' numbers (start, stop and preview), each raising PropertyChanged only when set to a new value.
' Json.NET writes most of them under short keys. With IgnoreAndPopulate, a value equal to its
' DefaultValue is left out when writing and filled back in when reading, so a missing PlayerNumber
' becomes 1 and a missing SLIO becomes 0. GetOutputIds and GetAllIds turn the settings into flat
' lists and treat any number of zero or below as unassigned.
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Mixers.Wheatstone
  ''' <summary>
  ''' Represents a SLIO channel
  ''' </summary>
  Public Class SlioChannelSettings
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    ''' <summary>
    ''' Initialised to 1 to match its DefaultValue, so a new object and one read from JSON without
    ''' this key both start at player 1.
    ''' </summary>
    Private _PlayerNumber As Integer = 1
    ''' <summary>
    ''' Identifies which player's channel this represents.
    ''' Player numbers ara 1-based.
    ''' </summary>
    <DefaultValue(1)> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property PlayerNumber As Integer
      Get
        Return _PlayerNumber
      End Get
      Set(ByVal value As Integer)
        ' Integer.Equals lets the setter skip the event when the same number is assigned again.
        If Not _PlayerNumber.Equals(value) Then
          _PlayerNumber = value
          NotifyPropertyChanged(NameOf(PlayerNumber))
        End If
      End Set
    End Property

    ''' <summary>
    ''' Zero means no SLIO here, because the Get methods drop values of 0 or less; the JSON key is
    ''' onss, so renaming the property does not break stored settings.
    ''' </summary>
    Private _OnStatusSlio As Integer
    ''' <summary>
    ''' The slio number of status for if it's on-air
    ''' </summary>
    <DefaultValue(0)> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate, PropertyName:="onss")>
    Public Property OnStatusSlio As Integer
      Get
        Return _OnStatusSlio
      End Get
      Set(ByVal value As Integer)
        If Not _OnStatusSlio.Equals(value) Then
          _OnStatusSlio = value
          NotifyPropertyChanged(NameOf(OnStatusSlio))
        End If
      End Set
    End Property

    Private _OffStatusSlio As Integer
    ''' <summary>
    ''' The slio number of status for if it's off-air
    ''' </summary>
    <DefaultValue(0)> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate, PropertyName:="ofss")>
    Public Property OffStatusSlio As Integer
      Get
        Return _OffStatusSlio
      End Get
      Set(ByVal value As Integer)
        If Not _OffStatusSlio.Equals(value) Then
          _OffStatusSlio = value
          NotifyPropertyChanged(NameOf(OffStatusSlio))
        End If
      End Set
    End Property

    Private _StartActionSlio As Integer
    ''' <summary>
    ''' The SLIO number for start action
    ''' </summary>
    <DefaultValue(0)> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate, PropertyName:="stas")>
    Public Property StartActionSlio As Integer
      Get
        Return _StartActionSlio
      End Get
      Set(ByVal value As Integer)
        If Not _StartActionSlio.Equals(value) Then
          _StartActionSlio = value
          NotifyPropertyChanged(NameOf(StartActionSlio))
        End If
      End Set
    End Property

    Private _StopActionSlio As Integer
    ''' <summary>
    ''' The SLIO number for stop action
    ''' </summary>
    <DefaultValue(0)> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate, PropertyName:="spas")>
    Public Property StopActionSlio As Integer
      Get
        Return _StopActionSlio
      End Get
      Set(ByVal value As Integer)
        If Not _StopActionSlio.Equals(value) Then
          _StopActionSlio = value
          NotifyPropertyChanged(NameOf(StopActionSlio))
        End If
      End Set
    End Property

    Private _PreviewActionSlio As Integer
    ''' <summary>
    ''' The SLIO number for previewing the file
    ''' </summary>
    <DefaultValue(0)> <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate, PropertyName:="pras")>
    Public Property PreviewActionSlio As Integer
      Get
        Return _PreviewActionSlio
      End Get
      Set(ByVal value As Integer)
        If Not _PreviewActionSlio.Equals(value) Then
          _PreviewActionSlio = value
          NotifyPropertyChanged(NameOf(PreviewActionSlio))
        End If
      End Set
    End Property

    ''' <summary>
    ''' Returns the output slios
    ''' </summary>
    ''' <returns></returns>
    Public Function GetOutputIds() As List(Of Integer)
      ' Adds in the order start, stop, preview, skipping values of 0 or less and keeping
      ' duplicates, so the list may hold fewer than three entries or repeat a number.
      Dim list = New List(Of Integer)
      If StartActionSlio > 0 Then list.Add(StartActionSlio)
      If StopActionSlio > 0 Then list.Add(StopActionSlio)
      If PreviewActionSlio > 0 Then list.Add(PreviewActionSlio)
      Return list
    End Function

    ''' <summary>
    ''' Returns the output and status slios
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAllIds() As List(Of Integer)
      ' Starts from a fresh output list and appends the on status and then the off status, so
      ' outputs come first; for the player 2 defaults (on 6, off 7, start 8, stop 9, preview 10)
      ' the result is 8, 9, 10, 6, 7.
      Dim list = GetOutputIds()
      If OnStatusSlio > 0 Then list.Add(OnStatusSlio)
      If OffStatusSlio > 0 Then list.Add(OffStatusSlio)
      Return list
    End Function
  End Class

End Namespace
