Imports System.ComponentModel

Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>The kinds of sync provider. LocalFiles is another name for LocalCache.</summary>
    Public Enum SyncProvidersEnum
        None = 0
        <Description("Local Cache")>
        LocalCache = 1
        LocalFiles = LocalCache
    End Enum

    ''' <summary>
    ''' How a sync group picks its media: by a media id range (MediaRange, Range, ItemRange and
    ''' ByMediaID are one value) or by media item type (MediaType and ItemType).
    ''' </summary>
    Public Enum SyncItemTypesEnum
        <Description("Media ID Range")>
        MediaRange = 0
        Range = MediaRange
        ItemRange = MediaRange
        ByMediaID = MediaRange
        <Description("Media Item Type")>
        MediaType = 1
        ItemType = MediaType
    End Enum

    ''' <summary>The running state of a provider. Started and Running are one state.</summary>
    Public Enum SyncProviderStatusEnum
        Stopped = 0
        Starting
        Started
        Running = Started
        Stopping
        ApplyChanges
    End Enum

    Public Enum SyncContentStatusEnum
        NotInitialised = 0
        SyncInProgress
        SyncOK
    End Enum

    Public Enum CurrentSyncTypeEnum
        None = 0
        WholeDatabase
        SpecificItemsOnly
    End Enum

    Public Enum SyncActionEnum
        DeleteFile = 0
        DownloadFile
        RenameFile
    End Enum

    ''' <summary>
    ''' The state of a cached media item, stored as a number in t_media.Status. Stale is another
    ''' name for Pending, Synced for InSync and ToDelete for MarkedForDeletionInEx (in its grace period).
    ''' </summary>
    Public Enum ItemSyncStatusEnum
        Pending = 0
        Syncing = 1
        InSync = 2
        MarkedForDeletion = 3
        MarkedForDeletionInEx = 4
        Stale = Pending
        Synced = InSync
        ToDelete = MarkedForDeletionInEx
        Unknown = 8
    End Enum

    ''' <summary>The state of a transport file row in the sync database.</summary>
    Public Enum SyncDbRowStateEnum
        None = 0
        Unknown
        Normal
        Saved
        LocalModified
        LocalDeleted
        CloudModified
        CloudDeleted
        NewerLocal
        NoActionRequired
        AvailableForImport
        CloudToLocalDownloading
        LocalToCloudUploading
        BackupTimeslotPending
        BackupTimeslotExists
        CaptionTimeslotCreate
        BackupExistsFile
        PlayExistsFile
        BackupAllFilePending
        BackupEntryOnlyPending
        PlayExistsPending
    End Enum

    Public Enum PlayoutBackupActionEnum
        None = 0
        Delete
        CreateRemoteFromLocalFile
        DeleteRemoteFromLocalDb
    End Enum
End Namespace
