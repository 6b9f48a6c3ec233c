Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>Where a station's smart transfer of its log playback to another location stands.</summary>
    Public Enum TransferStatusEnum
        None
        Requested
        Transferring
        Completed
        Cancelled
        Failed
    End Enum
End Namespace
