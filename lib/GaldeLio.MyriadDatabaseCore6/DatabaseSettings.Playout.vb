Imports System.Globalization
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class DatabaseSettings
        Private _PlayerVolumes As PlayerVolumeSettings
        Private _Remote As RemoteSettings

        Public ReadOnly Property PlayerVolumes As PlayerVolumeSettings
            Get
                If _PlayerVolumes Is Nothing Then _PlayerVolumes = New PlayerVolumeSettings(Me)
                Return _PlayerVolumes
            End Get
        End Property

        Public ReadOnly Property Remote As RemoteSettings
            Get
                If _Remote Is Nothing Then _Remote = New RemoteSettings(Me)
                Return _Remote
            End Get
        End Property

        ''' <summary>When the database's settings were last summarised to the metrics (UTC; never is Date.MinValue).</summary>
        Public ReadOnly Property LastSettingsSummarisedUtc As Date
            Get
                Return ReadDate("Metrics.LastSettingsSummarisedUtc")
            End Get
        End Property

        ''' <summary>When the stations' settings were last summarised to the metrics (UTC; never is Date.MinValue).</summary>
        Public ReadOnly Property LastStationSettingsSummarisedUtc As Date
            Get
                Return ReadDate("Metrics.LastStationSettingsSummarisedUtc")
            End Get
        End Property

        ''' <summary>Stamps now as when the stations' settings were last summarised.</summary>
        Public Sub SetLastStationSettingsSummarisedDate()
            Setting("Metrics.LastStationSettingsSummarisedUtc", 0) = Date.UtcNow.ToString("o", CultureInfo.InvariantCulture)
        End Sub

        Private Function ReadDate(key As String) As Date
            Dim value As Date
            Return If(Date.TryParse(CStr(Setting(key, 0)), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, value), value, Date.MinValue)
        End Function

        Friend Function ReadDouble(key As String, defaultValue As Double) As Double
            Dim value As Double
            Return If(Double.TryParse(CStr(Setting(key, 0)), NumberStyles.Float, CultureInfo.InvariantCulture, value), value, defaultValue)
        End Function

        ''' <summary>The players' volumes: how far a ducked player is turned down (setting PlayerVolumes.DuckedVolumedB).</summary>
        Public Class PlayerVolumeSettings
            Private ReadOnly _Owner As DatabaseSettings

            Friend Sub New(owner As DatabaseSettings)
                _Owner = owner
            End Sub

            ''' <summary>The ducked volume as a percentage of full volume (-10 dB, about 32 %, if not set).</summary>
            Public Function GetDuckedVolumeAsPercent() As Double
                Return 100 * Math.Pow(10, _Owner.ReadDouble("PlayerVolumes.DuckedVolumedB", -10) / 20)
            End Function
        End Class

        ''' <summary>How the database is used from other computers.</summary>
        Public Class RemoteSettings
            Private ReadOnly _Owner As DatabaseSettings

            Friend Sub New(owner As DatabaseSettings)
                _Owner = owner
            End Sub

            Public Property ConnectToRemotePlayout As Boolean
                Get
                    Return _Owner.ReadBoolean("Remote.ConnectToRemotePlayout", False)
                End Get
                Set(value As Boolean)
                    _Owner.Setting("Remote.ConnectToRemotePlayout", 0) = value
                End Set
            End Property

            Public Property StoreReplicationInformation As Boolean
                Get
                    Return _Owner.ReadBoolean("Remote.StoreReplicationInformation", False)
                End Get
                Set(value As Boolean)
                    _Owner.Setting("Remote.StoreReplicationInformation", 0) = value
                End Set
            End Property
        End Class

        Partial Public Class MediaSettings
            ''' <summary>Peak (waveform) files are made and kept beside the media.</summary>
            Public Property PeakFilesEnabled As Boolean
                Get
                    Return _Owner.ReadBoolean("Media.PeakFilesEnabled", True)
                End Get
                Set(value As Boolean)
                    _Owner.Setting("Media.PeakFilesEnabled", 0) = value
                End Set
            End Property

            ''' <summary>The format new recordings and imports are stored in.</summary>
            Public Property PrimaryAudioFormat As AudioFormat
                Get
                    Return New AudioFormat With {.FormatType = CType(_Owner.ReadInteger("Media.PrimaryAudioFormat", AudioFormat.FormatTypeEnum.mp3), AudioFormat.FormatTypeEnum)}
                End Get
                Set(value As AudioFormat)
                    _Owner.Setting("Media.PrimaryAudioFormat", 0) = CInt(value.FormatType)
                End Set
            End Property

            ''' <summary>New recordings get their extro found from the audio level.</summary>
            Public Property AutoExtroRecordings As Boolean
                Get
                    Return _Owner.ReadBoolean("Media.AutoExtroRecordings", False)
                End Get
                Set(value As Boolean)
                    _Owner.Setting("Media.AutoExtroRecordings", 0) = value
                End Set
            End Property

            ''' <summary>The level (dB) below which the end of an item counts as its extro.</summary>
            Public Property AutoExtroThresholddB As Single
                Get
                    Return CSng(_Owner.ReadDouble("Media.AutoExtroThresholddB", -12))
                End Get
                Set(value As Single)
                    _Owner.Setting("Media.AutoExtroThresholddB", 0) = value
                End Set
            End Property

            ''' <summary>How many digits a Media ID is entered with (the digits of MaxMediaId).</summary>
            Public ReadOnly Property ItemIdLength As Integer
                Get
                    Return MaxMediaId.ToString(CultureInfo.InvariantCulture).Length
                End Get
            End Property
        End Class
    End Class
End Namespace
