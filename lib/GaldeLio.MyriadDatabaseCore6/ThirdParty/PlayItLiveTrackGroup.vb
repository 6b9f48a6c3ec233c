Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A track group of a PlayIt Live database; imported as a Category attribute.</summary>
    Public Class PlayItLiveTrackGroup
        Public Property GUID As String
        Public Property Name As String
    End Class
End Namespace
