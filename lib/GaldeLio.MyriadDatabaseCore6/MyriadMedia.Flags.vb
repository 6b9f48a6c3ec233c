Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadMedia
        ''' <summary>What writing or deleting a media item also does, or leaves out.</summary>
        <Flags>
        Public Enum WriteMediaItemFlags
            None = 0
            DeleteFiles = 1
            SuppressSyncNotification = 2
            DontUpdateHistoryData = 4
            SkipUpdatingDuration = 8
            DoNotLogEvent = 16
            SuppressDuplicateFileMessageBoxes = 32
            SuppressAllMessageBoxes = 64
            IncludeLastModifiedDates = 128
            UpdatedItem = 256
            UpdatedPlayoutSegues = 512
            DoNotReadUnchanged = 1024
        End Enum

        ''' <summary>How a transport file (a media item's files and details in one zip) is imported.</summary>
        Public Class ImportTransportFileParams
            <Flags>
            Public Enum ImportFlags
                None = 0
                ImportAudio = 2
                ImportImages = 64
            End Enum

            Public Property Flags As ImportFlags
            Public Property PreserveLastModifiedDate As Boolean

            Public Sub New(Optional flags As ImportFlags = ImportFlags.ImportAudio Or ImportFlags.ImportImages)
                Me.Flags = flags
            End Sub
        End Class

        ''' <summary>How a transport file is written.</summary>
        Public Class ExportTransportFileParams
            Public Property CompressionLevel As IO.Compression.CompressionLevel = IO.Compression.CompressionLevel.Optimal
            Public Property Progress As ProgressClass
        End Class

        ''' <summary>The outcome of importing a media item: the item, or why it failed.</summary>
        Public Class ImportMediaFileResult
            Public Property Success As Boolean
            Public Property FailureReason As String = ""
            Public Property MediaItem As MyriadMediaEngineCore6.MediaItem
        End Class
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.Media
    ''' <summary>How a media item is deleted.</summary>
    Public Class DeleteItemParams
        Public Property Flags As MyriadMedia.WriteMediaItemFlags

        Public Sub New(flags As MyriadMedia.WriteMediaItemFlags)
            Me.Flags = flags
        End Sub
    End Class
End Namespace
