Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Encoder1.Core
    ''' <summary>One encoder of the encoder service, as the service reports it; a change of its state or now playing is notified.</summary>
    Public Class EncoderInfo
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' The encoder's run state as the service reports it; StatusChanged notifications carry one
        ''' of these values.
        ''' </summary>
        Public Enum EncoderStatus
            Stopped
            Starting
            Running
            Stopping
            Failed
        End Enum

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _IsStreaming As Boolean
        Private _Status As EncoderStatus
        Private _NowPlayingSimple As String
        Private _NowPlayingTitle As String
        Private _NowPlayingArtist As String

        ''' <summary>
        ''' Guid and ExternalReference are plain properties and raise no PropertyChanged; the hub's
        ''' methods address an encoder by one or the other.
        ''' </summary>
        Public Property Guid As String
        Public Property ExternalReference As String

        ''' <summary>
        ''' The notifying setters go through SetValue, which raises PropertyChanged only when the
        ''' value actually changes.
        ''' </summary>
        Public Property IsStreaming As Boolean
            Get
                Return _IsStreaming
            End Get
            Set(value As Boolean)
                SetValue(_IsStreaming, value)
            End Set
        End Property

        Public Property Status As EncoderStatus
            Get
                Return _Status
            End Get
            Set(value As EncoderStatus)
                SetValue(_Status, value)
            End Set
        End Property

        Public Property NowPlayingSimple As String
            Get
                Return _NowPlayingSimple
            End Get
            Set(value As String)
                SetValue(_NowPlayingSimple, value)
            End Set
        End Property

        Public Property NowPlayingTitle As String
            Get
                Return _NowPlayingTitle
            End Get
            Set(value As String)
                SetValue(_NowPlayingTitle, value)
            End Set
        End Property

        Public Property NowPlayingArtist As String
            Get
                Return _NowPlayingArtist
            End Get
            Set(value As String)
                SetValue(_NowPlayingArtist, value)
            End Set
        End Property

        ''' <summary>
        ''' Object.Equals compares strings and enum values by value, so setting the same text or
        ''' status again raises nothing. CallerMemberName fills in the calling property's name, so
        ''' each setter passes just the field and the value. The field is ByRef, so it is updated
        ''' before the event and handlers read the new value.
        ''' </summary>
        Private Sub SetValue(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional propertyName As String = "")
            If Equals(field, value) Then Return
            field = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>An encoder's input levels.</summary>
    Public Class EncoderLevels
        ''' <summary>
        ''' One level per channel, in the form the LevelsChanged notification sends them.
        ''' </summary>
        Public Property LeftLevel As Double
        Public Property RightLevel As Double
    End Class

    ''' <summary>An entry of an encoder's event log.</summary>
    Public Class EventLogItem
        Public Property DateTimeUtc As Date
        Public Property Message As String
    End Class

    ''' <summary>The encoder service's settings: its encoders.</summary>
    Public Class ServerSettings
        ''' <summary>
        ''' The encoder list as GetServerSettings returns it and SetServerSettings sends it.
        ''' </summary>
        Public Property Encoders As List(Of EncoderInfo)
    End Class
End Namespace
