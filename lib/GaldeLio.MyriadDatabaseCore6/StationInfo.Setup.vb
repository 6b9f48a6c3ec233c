Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class StationInfo
        Public Property CallSign As String
        ''' <summary>The station's key for the vendor portal's station API.</summary>
        Public Property BRApiKey As String
    End Class

    Partial Public Class StationSettings
        Partial Public Class AutoTrimSettings
            Public Property EnableTimeStretch As Boolean
        End Class

        Partial Public Class SchedulingSettings
            ''' <summary>
            ''' Defaults to True, so IsAdvertScheduleOrImportEnabled is True for a new station even
            ''' while its advert log import is off.
            ''' </summary>
            Public Property ScheduleAdverts As Boolean = True
            Public Property UseAlbumSepWarningThreshold As Boolean
        End Class
    End Class

    Partial Public Class DatabaseSettings
        ''' <summary>
        ''' Stays Nothing until the Scheduling property is first read.
        ''' </summary>
        Private _Scheduling As SchedulingSettings

        ''' <summary>
        ''' Created on first read and reused after that, so every caller gets the same
        ''' SchedulingSettings, bound to this DatabaseSettings.
        ''' </summary>
        Public ReadOnly Property Scheduling As SchedulingSettings
            Get
                If _Scheduling Is Nothing Then _Scheduling = New SchedulingSettings(Me)
                Return _Scheduling
            End Get
        End Property

        ''' <summary>Reads a True/False setting of the database (station 0).</summary>
        Friend Function ReadBoolean(key As String, defaultValue As Boolean) As Boolean
            ' Receives the parsed result; it is used only when TryParse succeeds.
            Dim value As Boolean
            ' Boolean.TryParse accepts only "True" or "False", in any case and with surrounding
            ' spaces, so a stored "true" gives True. "1", "yes", an empty text and a missing
            ' setting that CStr turns into Nothing all give defaultValue.
            Return If(Boolean.TryParse(CStr(Setting(key, 0)), value), value, defaultValue)
        End Function

        ''' <summary>
        ''' Database-wide scheduling options. Each value is read from and written to the station 0
        ''' setting of its key on every access, with nothing cached in this object.
        ''' </summary>
        Public Class SchedulingSettings
            Private ReadOnly _Owner As DatabaseSettings

            ''' <summary>
            ''' Friend, so outside code gets an instance only through DatabaseSettings.Scheduling.
            ''' </summary>
            Friend Sub New(owner As DatabaseSettings)
                _Owner = owner
            End Sub

            Public Property EnhancedMode As Boolean
                Get
                    ' Unset or unparseable values read as False.
                    Return _Owner.ReadBoolean("Scheduling.EnhancedMode", False)
                End Get
                Set(value As Boolean)
                    _Owner.Setting("Scheduling.EnhancedMode", 0) = value
                End Set
            End Property
        End Class

        Partial Public Class MediaSettings
            Public Property EnhanceAlbumTitleVisibility As Boolean
                Get
                    Return _Owner.ReadBoolean("Media.EnhanceAlbumTitleVisibility", False)
                End Get
                Set(value As Boolean)
                    _Owner.Setting("Media.EnhanceAlbumTitleVisibility", 0) = value
                End Set
            End Property

            Public Property EnablePerStationAttributes As Boolean
                Get
                    Return _Owner.ReadBoolean("Media.EnablePerStationAttributes", False)
                End Get
                Set(value As Boolean)
                    _Owner.Setting("Media.EnablePerStationAttributes", 0) = value
                End Set
            End Property

            ''' <summary>
            ''' The setter stores the enum's number through CInt. The getter casts the stored
            ''' integer back, and it defaults to 0 when the setting is unset. An integer with no
            ''' named member still casts into the enum type.
            ''' </summary>
            Public Property ExternalLinkedFilesLocation As MyriadCore6.ExternalLinkedFilesLocationEnum
                Get
                    Return CType(_Owner.ReadInteger("Media.ExternalLinkedFilesLocation", 0), MyriadCore6.ExternalLinkedFilesLocationEnum)
                End Get
                Set(value As MyriadCore6.ExternalLinkedFilesLocationEnum)
                    _Owner.Setting("Media.ExternalLinkedFilesLocation", 0) = CInt(value)
                End Set
            End Property

            Public Property AlwaysShowExternalReferenceOptions As Boolean
                Get
                    Return _Owner.ReadBoolean("Media.AlwaysShowExternalReferenceOptions", False)
                End Get
                Set(value As Boolean)
                    _Owner.Setting("Media.AlwaysShowExternalReferenceOptions", 0) = value
                End Set
            End Property

            Public Property ExternalReferencesMustBeUnique As Boolean
                Get
                    Return _Owner.ReadBoolean("Media.ExternalReferencesMustBeUnique", False)
                End Get
                Set(value As Boolean)
                    _Owner.Setting("Media.ExternalReferencesMustBeUnique", 0) = value
                End Set
            End Property

            ''' <summary>
            ''' Unlike its sibling flags, this one defaults to True when the setting is unset or
            ''' unparseable.
            ''' </summary>
            Public Property PermanentlyProcessMediaDuringImport As Boolean
                Get
                    Return _Owner.ReadBoolean("Media.PermanentlyProcessMediaDuringImport", True)
                End Get
                Set(value As Boolean)
                    _Owner.Setting("Media.PermanentlyProcessMediaDuringImport", 0) = value
                End Set
            End Property
        End Class
    End Class
End Namespace
