Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>The state of a station's audio engine: its mode, the item on the main chain and the show of the current hour.</summary>
    Public Class QaeState
        Public Property Mode As DbCoreShared.QaeModeEnum
        Public Property IsRunning As Boolean
        Public Property MainItemSequence As LogItemSequence
        Public Property MainItemTimeRemaining As TimeSpan
        Public Property CurrentHourDateTimeUtc As Date
        Public Property CurrentHourShowReference As String
        Public Property CurrentHourShowName As String
        Public Property CurrentHourShowTitle As String
        Public Property CurrentHourShowPresenters As New List(Of Integer)
    End Class
End Namespace
