Imports Newtonsoft.Json

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>What a player or preview device plays to.</summary>
    Public Enum MediaDeviceTypeEnum
        MediaPlayer
        MasterPreview
    End Enum

    ''' <summary>One player's settings: its output device and whether what it plays is sent on as the station's current item.</summary>
    Public Class PlayerSettings
        Public Property DeviceType As MediaDeviceTypeEnum
        Public Property AudioUid As String = ""
        Public Property DeviceId As Integer
        Public Property Name As String = ""
        ''' <summary>An item played by hand in this player is sent to the outside connections as the current item.</summary>
        Public Property AlwaysSendToOcp As Boolean

        Public Sub New()
        End Sub

        Public Sub New(deviceType As MediaDeviceTypeEnum, audioUid As String, deviceId As Integer, name As String)
            Me.DeviceType = deviceType
            Me.AudioUid = audioUid
            Me.DeviceId = deviceId
            Me.Name = name
        End Sub
    End Class

    ''' <summary>The SmoothStream audio library's settings.</summary>
    Public Class SmoothStreamSettings
        Public Property SSDebugMode As Boolean
    End Class

    ''' <summary>The audio devices the editor plays to and the recorder records from.</summary>
    Public Class MediaDevicesSettings
        Public Property EditAudioUid As String = ""
        Public Property RecordAudioUid As String = ""
    End Class

    Partial Public Class MediaEngineSettings
        ''' <summary>The profile the settings belong to, and the program that loaded them.</summary>
        <JsonIgnore>
        Public Property ProfileName As String = ""
        <JsonIgnore>
        Public Property ApplicationType As LoadProfileAppTypeEnum
        ''' <summary>The program says which player plays what, rather than the engine.</summary>
        Public Property ManualPlayerAssignment As Boolean
        Public Property NumberRecorders As Integer
        ''' <summary>Each player's settings, by player reference from 1.</summary>
        Public Property Players As New Dictionary(Of Integer, PlayerSettings)
        ''' <summary>The player references in the order they are shown.</summary>
        Public Property PlayerOrders As New List(Of Integer)
        Public Property SmoothStream As New SmoothStreamSettings
        Public Property MediaDevices As New MediaDevicesSettings

        Public Sub New()
        End Sub

        ''' <summary>Settings for numberPlayers players (each with its own settings) and numberRecorders recorders.</summary>
        Public Sub New(numberPlayers As Integer, numberRecorders As Integer)
            Me.NumberPlayers = numberPlayers
            Me.NumberRecorders = numberRecorders
            For reference = 1 To numberPlayers
                Players(reference) = New PlayerSettings
                PlayerOrders.Add(reference)
            Next
        End Sub

        ''' <summary>The player's settings, made (and kept) when the profile holds none for it.</summary>
        Public Function GetPlayerSettings(reference As Integer) As PlayerSettings
            Dim settings As PlayerSettings = Nothing
            If Not Players.TryGetValue(reference, settings) Then
                settings = New PlayerSettings
                Players(reference) = settings
            End If
            Return settings
        End Function
    End Class
End Namespace
