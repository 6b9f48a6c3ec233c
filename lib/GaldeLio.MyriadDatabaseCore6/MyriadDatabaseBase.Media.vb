Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabaseBase
        ''' <summary>The database's media, where it is a Myriad database on SQL Server.</summary>
        Public ReadOnly Property MediaBasic As MyriadMedia
            Get
                Return TryCast(Me, MyriadDatabase)?.Media
            End Get
        End Property
    End Class

    Partial Public Class MyriadMedia
        ''' <summary>The item of that Media ID as the station sees it; the result holds Nothing when there is none.</summary>
        Public Function ReadItemAsync(mediaId As Integer, Optional stationId As Integer = 0, Optional attributesStationId As Integer = 0, Optional additionalInfo As MediaItemAdditionalInfoEnum = MediaItemAdditionalInfoEnum.All,
                                      Optional extraInfo As MediaItemExtraInfoEnum = MediaItemExtraInfoEnum.None, Optional silentMode As Boolean = True) As Task(Of ObjectResult(Of MediaItem))
            Return Task.Run(Function() New ObjectResult(Of MediaItem)(ReadItem(mediaId, silentMode)))
        End Function
    End Class
End Namespace
