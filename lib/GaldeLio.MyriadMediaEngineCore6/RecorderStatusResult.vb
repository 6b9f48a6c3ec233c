Namespace GaldeLio.MyriadMediaEngineCore6
    ''' <summary>A recorder's status as the playout program's commands report it (sent as JSON).</summary>
    Public Class RecorderStatusResult
        Public Property RecorderIndex As Integer
        Public Property StationId As Integer
        Public Property Status As MediaRecorderAudio.StatusEnum
        Public Property MediaId As Integer?
        Public Property ItemTitle As String = ""
    End Class
End Namespace
