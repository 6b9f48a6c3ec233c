Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadMediaEngineCore6.PlayHistory
    ''' <summary>What the station's play history keeps of a played item: how long it played, where, by whom and in which on-air state.</summary>
    Partial Public Class PlayLogItem
        ''' <summary>How the station was on air when the item played, as flags.</summary>
        <Flags>
        Public Enum OnAirModeFlags
            None = 0
            OnAirMode = 1
            SplitConnected = 2
            SplitClient = 4
        End Enum

        Public Property EndDateTimeUtc As DateTime
        Public Property PlayedDuration As TimeSpan
        ''' <summary>The log item it played for; 0 for an item played by hand.</summary>
        Public Property LogReference As Integer
        Public Property ContentType As MediaContentTypesEnum
        Public Property StationId As Integer = -1
        Public Property PlayedLocationId As Integer
        Public Property MyriadLoginName As String = ""
        ''' <summary>The hardware lines in use when it played.</summary>
        Public Property HardwareState As String
        Public Property OnAirMode As OnAirModeFlags

        Public Sub New()
        End Sub

        Public Sub New(item As MediaItem)
            MediaId = item.MediaId
            Title = item.Title
            ContentType = item.ContentType
        End Sub
    End Class
End Namespace
