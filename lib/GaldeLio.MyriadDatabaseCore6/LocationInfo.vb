Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A computer and program using the database (a row of table Locations).</summary>
    Partial Public Class LocationInfo
        Public Property MachineName As String
        Public Property SoftwareType As SoftwareTypeEnum
        Public Property ProfileName As String
        Public Property Description As String
        ''' <summary>Another location's audio engine may hand its playback over to this one.</summary>
        Public Property HasQaeSmartTransferMode As Boolean
        ''' <summary>The location is offered to remote connections.</summary>
        Public Property ShowInRemote As Boolean
    End Class

    ''' <summary>The API keys a location's web service accepts.</summary>
    Public Class ApiKeyInformation
        Public Property OpenApi As New KeyLists

        Public Class KeyLists
            Public Property ReadKeys As New List(Of KeyInfo)
            Public Property WriteKeys As New List(Of KeyInfo)
        End Class

        Public Class KeyInfo
            Public Property Value As String
        End Class
    End Class
End Namespace
