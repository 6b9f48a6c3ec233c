Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>The engine's recorders, by reference from 1.</summary>
    Partial Public Class MediaDevices
        Public ReadOnly Property Devices As New Dictionary(Of Integer, MediaDeviceBase)

        Public ReadOnly Property NumberDevices As Integer
            Get
                Return Devices.Count
            End Get
        End Property
    End Class

    ''' <summary>What the playout program's start sets on, and asks of, the engine it creates.</summary>
    Partial Public Class MediaEngine
        ''' <summary>Finds where an item's media file is before a player takes it (the program's resolver).</summary>
        Public Property ResolveMediaLocationAsync As Func(Of MediaPlayerBase, MediaItem, Task)
        ''' <summary>The program's own id (its profile settings' Guid), sent with the engine's metrics.</summary>
        Public Property ApplicationGuid As Guid
        Public ReadOnly Property MediaRecorders As New MediaDevices

        ''' <summary>Where the players are: on a remote engine host once its client is made, else here.</summary>
        Public ReadOnly Property PlayersType As PlayerTypeEnum
            Get
                Return If(RemoteMediaEngineClient IsNot Nothing, PlayerTypeEnum.Remote, PlayerTypeEnum.Local)
            End Get
        End Property

        ''' <summary>Loads the profile's settings, then sizes the engine to the players it is to create (0 keeps the profile's count).</summary>
        Public Function LoadProfile(appType As MediaEngineSettings.LoadProfileAppTypeEnum, profileName As String, settingsFilenameSuffix As String,
                                    numberOfPlayersToLoad As Integer, numberOfPlayersToCreate As Integer, silentMode As Boolean) As Boolean
            If Not LoadProfile(appType, profileName, settingsFilenameSuffix, silentMode) Then Return False
            If numberOfPlayersToCreate > 0 Then Settings.NumberPlayers = numberOfPlayersToCreate
            Return True
        End Function

        ''' <summary>Makes the profile's recorders, numbered from 1.</summary>
        Public Function CreateRecorders(silentMode As Boolean) As Boolean
            MediaRecorders.Devices.Clear()
            For reference = 1 To Settings.NumberRecorders
                MediaRecorders.Devices(reference) = New MediaRecorderAudio(Me, reference)
            Next
            Return True
        End Function
    End Class
End Namespace
