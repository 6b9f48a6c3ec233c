Imports GaldeLio.Directory6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A media item's information in a window of its own.</summary>
    Public Class MediaItemInformationWindow
        Inherits Window

        Public ReadOnly Property InfoViewControl As New MediaItemInfoView

        Sub New(database As MyriadDatabase, stationId As Integer, mediaEngine As MediaEngine, qae As QnxtAudioEngine, directoryDatabase As DirectoryDatabase, stationRecentInfo As StationRecentInformation, appCallback As IAppCallback)
            ' The view gets its database, station, engine and callback before the title is read
            ' from it.
            With InfoViewControl
                .MyriadDatabase = database
                .StationId = stationId
                .MediaEngine = mediaEngine
                .AppCallback = appCallback
            End With
            Title = InfoViewControl.TileTitle
            Content = InfoViewControl
        End Sub

        Public Function DisplayItemAsync(item As MediaItem) As Task(Of Boolean)
            ' Passes the call on to the info view and returns its result.
            Return InfoViewControl.DisplayItemAsync(item)
        End Function
    End Class
End Namespace
