Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6.PlayHistory
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>The settings of a profile's media engine, kept in MediaEngineSettings.json.</summary>
    Partial Public Class MediaEngineSettings
        ''' <summary>
        ''' LoadProfile stores this value in Settings.ApplicationType. That property is JsonIgnore,
        ''' so it records which program loaded the profile, not anything read from the file.
        ''' </summary>
        Public Enum LoadProfileAppTypeEnum
            Host
            Playout
            History
            MediaPlayer
            MultiStation
            AppCommonProfileDirectory
        End Enum

        ''' <summary>
        ''' This default of 4 applies when the settings file is missing or has no NumberPlayers
        ''' value. The LoadProfile overload replaces it when numberOfPlayersToCreate is above 0.
        ''' CreatePlayersAsync then makes local players 1 to NumberPlayers.
        ''' </summary>
        Public Property NumberPlayers As Integer = 4
    End Class

    ''' <summary>The players of an engine, by reference 1 to NumberPlayers.</summary>
    Partial Public Class MediaPlayers
        ''' <summary>
        ''' Keyed by player reference. Local creation fills it, and so do both remote connect paths,
        ''' which put each MediaPlayerRemote here as well as in their own collection.
        ''' </summary>
        Public ReadOnly Property Players As New Dictionary(Of Integer, MediaPlayerBase)

        ''' <summary>
        ''' Counts the players actually held, so it can differ from Settings.NumberPlayers: a remote
        ''' host supplies its own players, and the count is 0 after TerminatePlayersAsync.
        ''' </summary>
        Public ReadOnly Property NumberPlayers As Integer
            Get
                Return Players.Count
            End Get
        End Property

        ''' <summary>The player whose list has the id and whose status is one of statusFlags.</summary>
        Public Function GetPlayerByMediaId(mediaId As Integer, Optional stationId As Integer = -1, Optional statusFlags As MediaPlayerState.StatusEnum = MediaPlayerState.StatusEnum.eAny) As MediaPlayerBase
            ' Status is tested as flags, so a player matches when its status shares any bit with
            ' statusFlags. A player without a media item is skipped before MediaId is compared.
            ' The first match met while enumerating the dictionary wins, or Nothing if none
            ' matches.
            Return Players.Values.FirstOrDefault(Function(p) p.State.MediaItem IsNot Nothing AndAlso p.MediaId = mediaId AndAlso (p.State.Status And statusFlags) <> 0)
        End Function

        Public Function GetAvailablePlayerCount(statusFlags As MediaPlayerState.StatusEnum) As Integer
            ' Uses the same shared-bit test, so a statusFlags of 0 always gives 0.
            Return Players.Values.Where(Function(p) (p.State.Status And statusFlags) <> 0).Count
        End Function

        ''' <summary>The first player that holds nothing; every player plays every kind of item.</summary>
        Public Function GetAvailablePlayer(contentType As MediaContentTypesEnum) As MediaPlayerBase
            ' This compares for equality with eReady rather than testing a bit. A status that
            ' carries eReady together with another flag therefore doesn't count. Returns Nothing
            ' when no player is ready.
            Return Players.Values.FirstOrDefault(Function(p) p.State.Status = MediaPlayerState.StatusEnum.eReady)
        End Function
    End Class

    ''' <summary>
    ''' The players of one profile, the items they played, and whether the fallback list plays.
    ''' </summary>
    Partial Public Class MediaEngine
        ''' <summary>
        ''' MediaEngine, MediaList, UseRemotePlayers and GrpcRemote all take Remote's value, so the
        ''' test playerType = Remote in CreatePlayersAsync accepts each of them.
        ''' </summary>
        Public Enum PlayerTypeEnum
            eStandard
            Remote
            None
            NAudio
            Local
            MediaEngine = Remote
            MediaList = Remote
            UseRemotePlayers = Remote
            GrpcRemote = Remote
            Showy
        End Enum

        ''' <summary>
        ''' Count is the total number of entries held after the add, not how many were just added.
        ''' </summary>
        Public Class NewPlayLogsAvailableEventArgs
            Inherits System.EventArgs
            Public Property Count As Integer
        End Class

        Public Class FallbackStateChangedArgs
            Inherits System.EventArgs
            Public Property IsRunning As Boolean
        End Class

        Public Event NewPlayLogsAvailableEvent(sender As MediaEngine, e As NewPlayLogsAvailableEventArgs)
        Public Event FallbackListStateChanged(sender As MediaEngine, e As FallbackStateChangedArgs)

        ''' <summary>
        ''' Guarded by SyncLock on the list itself in AddPlayLog, AddRemotePlayLogs and GetPlayLogs.
        ''' </summary>
        Private ReadOnly _PlayLogs As New List(Of PlayLogItem)
        Private _FallbackListIsRunning As Boolean

        Public ReadOnly Property MediaPlayers As New MediaPlayers
        Public ReadOnly Property InstanceGuid As Guid = Guid.NewGuid
        Public Property ProfileName As String = ""
        Public Property Settings As MediaEngineSettings

        ''' <summary>
        ''' Reads the profile's settings (its settings file for settingsFilenameSuffix, a station's
        ''' or ""); a missing file gives the defaults. False without a profile name or when the
        ''' file can't be read.
        ''' </summary>
        Public Function LoadProfile(appType As MediaEngineSettings.LoadProfileAppTypeEnum, profileName As String, settingsFilenameSuffix As String, silentMode As Boolean) As Boolean
            ' Returns before touching Settings, so any settings loaded earlier are kept.
            If String.IsNullOrEmpty(profileName) Then Return False
            Dim settingsFileName = MediaEngineSettings.GetSettingsFileName(profileName, settingsFilenameSuffix)
            Try
                ' Builds a fresh settings object instead of populating the current one. Settings
                ' is assigned only once reading and deserializing succeed, so a failure leaves the
                ' previous settings in place.
                Settings = If(IO.File.Exists(settingsFileName), JsonConvert.DeserializeObject(Of MediaEngineSettings)(IO.File.ReadAllText(settingsFileName)), New MediaEngineSettings)
            Catch ex As Exception
                ReportError(String.Format(My.Resources.MediaResources.LoadingTheMediaEngineSettingsValueErrorText, settingsFileName), ex, silentMode)
                Return False
            End Try
            ' The names are set only after a successful read.
            Me.ProfileName = profileName
            Settings.ProfileName = profileName
            Settings.ApplicationType = appType
            Return True
        End Function

        Public Function CreatePlayersAsync(playerType As PlayerTypeEnum, silentMode As Boolean) As Task(Of BooleanResult)
            ' Without a loaded profile, the text ReportError returns becomes the failure message.
            If Settings Is Nothing Then Return Task.FromResult(New BooleanResult(False, ReportError(My.Resources.MediaResources.CreatingMediaPlayersNoProfileErrorText, Nothing, silentMode)))
            ' The remote path takes the host's players, not Settings.NumberPlayers.
            If playerType = PlayerTypeEnum.Remote Then Return CreateRemotePlayersAsync(silentMode)
            ' A count of 0 or less creates no players yet still returns success. A player already
            ' at a reference is replaced, and references above the count are left as they are.
            For reference = 1 To Settings.NumberPlayers
                ' GetPlayerSettings adds default settings for any missing reference. For example,
                ' with NumberPlayers 4 and a profile holding players 1 and 2, entries 3 and 4 are
                ' added to Settings.Players.
                MediaPlayers.Players(reference) = New MediaPlayerBase(Me, reference) With {.Settings = Settings.GetPlayerSettings(reference)}
            Next
            Return Task.FromResult(BooleanResult.TrueResult)
        End Function

        Public Function TerminatePlayersAsync() As Task
            For Each player In MediaPlayers.Players.Values
                player.Terminate()
            Next
            MediaPlayers.Players.Clear()
            ' The remote client field is not cleared, so PlayersType still reports Remote
            ' afterwards.
            Return If(_RemoteMediaEngineClient?.DisconnectAsync(), Task.CompletedTask)
        End Function

        Public Property FallbackListIsRunning As Boolean
            Get
                Return _FallbackListIsRunning
            End Get
            Set(value As Boolean)
                ' The event is raised only on a real change.
                If _FallbackListIsRunning = value Then Return
                _FallbackListIsRunning = value
                RaiseEvent FallbackListStateChanged(Me, New FallbackStateChangedArgs With {.IsRunning = value})
            End Set
        End Property

        Friend Sub AddPlayLog(log As PlayLogItem)
            Dim count As Integer
            ' Count is read inside the lock so it matches the list at that moment. The event is
            ' raised after the lock is released.
            SyncLock _PlayLogs
                _PlayLogs.Add(log)
                count = _PlayLogs.Count
            End SyncLock
            RaiseEvent NewPlayLogsAvailableEvent(Me, New NewPlayLogsAvailableEventArgs With {.Count = count})
        End Sub

        ''' <summary>The items played since the logs were last cleared; clear empties the log.</summary>
        Public Function GetPlayLogs(clear As Boolean) As List(Of PlayLogItem)
            SyncLock _PlayLogs
                ' The copy is taken under the lock, so the returned list is unaffected by later
                ' adds or by the clear.
                Dim logs = _PlayLogs.ToList
                If clear Then _PlayLogs.Clear()
                Return logs
            End SyncLock
        End Function
    End Class
End Namespace
