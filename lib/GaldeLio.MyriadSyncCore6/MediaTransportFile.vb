Imports System.Threading

Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>
    ''' The sync state of one media item's transport file, local and remote. Setting any tracked
    ''' value marks the row as edited, so it is written on the next save.
    ''' </summary>
    Public Class MediaTransportFile
        ''' <summary>
        ''' A new row starts as Unknown, not None.
        ''' </summary>
        Private _State As SyncDbRowStateEnum = SyncDbRowStateEnum.Unknown
        Private _LocalExists As Boolean
        Private _LocalModifiedUtc As Date?
        Private _LocalDeletedUtc As Date?
        Private _CloudExists As Boolean
        Private _CloudModifiedUtc As Date?
        Private _CloudDeletedUtc As Date?
        Private _CloudId As String

        Public Sub New(mediaId As Integer)
            Me.MediaId = mediaId
            ' Filename starts out equal to the title looked up for this media id, and it can be
            ' changed later without touching FileTitle.
            FileTitle = MyriadDatabaseCore6.MyriadMedia.GetMediaItemFileTitle(mediaId)
            Filename = FileTitle
            ' The constructor sets IsEdited itself because it assigns no tracked property, so a
            ' newly made row is saved even though none of its sync values have been set yet.
            IsEdited = True
        End Sub

        Public Property MediaId As Integer
        Public Property SyncDbId As Integer
        ''' <summary>
        ''' Filename, FileTitle, TempFile, ImportFailCount, Action and CurrentAction are plain
        ''' properties: changing them does not set IsEdited, so such a change alone does not cause
        ''' the row to be saved.
        ''' </summary>
        Public Property Filename As String
        Public Property FileTitle As String
        Public Property TempFile As String
        Public Property ImportFailCount As Integer
        ''' <summary>
        ''' Each tracked setter below sets this to True, and nothing in this class sets it back to
        ''' False; clearing it after a save is up to the caller.
        ''' </summary>
        Public Property IsEdited As Boolean
        Public Property IsQueuedForDeletion As Boolean
        Public Property Action As PlayoutBackupActionEnum
        Public Property CurrentAction As PlayoutBackupActionEnum
        ''' <summary>
        ''' Each instance creates its own source when it is constructed; because the property can be
        ''' set, a source that has been cancelled can be replaced with a new one.
        ''' </summary>
        Public Property CancellationTokenSource As New CancellationTokenSource

        Public Property State As SyncDbRowStateEnum
            Get
                Return _State
            End Get
            Set(value As SyncDbRowStateEnum)
                _State = value
                ' The setter does not compare the old and new values, so assigning the value the
                ' row already holds still marks it as edited; this pattern repeats in every
                ' tracked setter below.
                IsEdited = True
            End Set
        End Property

        Public Property LocalExists As Boolean
            Get
                Return _LocalExists
            End Get
            Set(value As Boolean)
                _LocalExists = value
                IsEdited = True
            End Set
        End Property

        ''' <summary>
        ''' The local and cloud times are nullable, and Nothing means no time is recorded. Setting
        ''' one does not change the matching Exists flag.
        ''' </summary>
        Public Property LocalModifiedUtc As Date?
            Get
                Return _LocalModifiedUtc
            End Get
            Set(value As Date?)
                _LocalModifiedUtc = value
                IsEdited = True
            End Set
        End Property

        Public Property LocalDeletedUtc As Date?
            Get
                Return _LocalDeletedUtc
            End Get
            Set(value As Date?)
                _LocalDeletedUtc = value
                IsEdited = True
            End Set
        End Property

        Public Property CloudExists As Boolean
            Get
                Return _CloudExists
            End Get
            Set(value As Boolean)
                _CloudExists = value
                IsEdited = True
            End Set
        End Property

        Public Property CloudModifiedUtc As Date?
            Get
                Return _CloudModifiedUtc
            End Get
            Set(value As Date?)
                _CloudModifiedUtc = value
                IsEdited = True
            End Set
        End Property

        Public Property CloudDeletedUtc As Date?
            Get
                Return _CloudDeletedUtc
            End Get
            Set(value As Date?)
                _CloudDeletedUtc = value
                IsEdited = True
            End Set
        End Property

        Public Property CloudId As String
            Get
                Return _CloudId
            End Get
            Set(value As String)
                _CloudId = value
                IsEdited = True
            End Set
        End Property
    End Class
End Namespace
