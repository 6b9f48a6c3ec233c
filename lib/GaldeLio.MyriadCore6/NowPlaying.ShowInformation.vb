Namespace GaldeLio.MyriadCore6.NowPlaying
    ''' <summary>The show now on air on a station and who presents it, as sent to the encoders and OCP.</summary>
    Public Class ShowInformation
        Public Property Reference As String
        Public Property ShowName As String
        Public Property ShowTitle As String
        Public Property ShowPresenters As New List(Of Integer)
        Public Property UserLoginName As String
        Public Property UserFullName As String
    End Class
End Namespace
