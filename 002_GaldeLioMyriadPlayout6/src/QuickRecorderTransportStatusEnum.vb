''' <summary>
''' Transport states of the quick recorder are exclusive values rather than combinable flags, with
''' Stopped as the zero default.
''' </summary>
Public Enum QuickRecorderTransportStatusEnum
    Stopped
    Playing
    Paused
    Recording
End Enum
