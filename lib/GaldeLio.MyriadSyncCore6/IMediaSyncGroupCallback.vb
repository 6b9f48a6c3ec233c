Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>Told when the media of a sync group changed in the Myriad database.</summary>
    Public Interface IMediaSyncGroupCallback
        Sub OnMyriadMediaChanged(group As MediaSyncGroupBase)
    End Interface
End Namespace
