Imports GaldeLio.MyriadCore6.NowPlaying

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' What a station is playing now (its now-playing log items) and its show information, shared by
    ''' the station's outside connections and views. Read and replace CurrentOcpLogItems under
    ''' CurrentOcpLogItemsLock.
    ''' </summary>
    Public Class StationCurrentInformation
        Public ReadOnly Property StationId As Integer
        Public ReadOnly Property CurrentOcpLogItems As New LogItems
        Public ReadOnly Property CurrentOcpLogItemsLock As New Object
        Public Property ShowInformation As New ShowInformation

        ''' <summary>Items a player plays outside the log (by player), sent before the log's own items.</summary>
        Public ReadOnly Property OverrideLogItems As New Dictionary(Of Object, LogItem)

        Public Event ShowInfoChanged(sender As StationCurrentInformation, e As EventArgs)
        Public Event CurrentOCPItemsChanged(sender As StationCurrentInformation, e As EventArgs)

        Sub New(stationId As Integer)
            Me.StationId = stationId
        End Sub

        ''' <summary>A copy of the now-playing items; with includeOverrides the players' own items come first, the latest start first.</summary>
        Public Function GetCurrentOcpLogItems(includeOverrides As Boolean) As List(Of LogItem)
            SyncLock CurrentOcpLogItemsLock
                Dim result As New List(Of LogItem)
                If includeOverrides Then result.AddRange(OverrideLogItems.Values.OrderByDescending(Function(li) li.EstimatedStartDateTimeUtc))
                result.AddRange(CurrentOcpLogItems)
                Return result
            End SyncLock
        End Function

        Public Sub RaiseShowInfoChanged()
            RaiseEvent ShowInfoChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub RaiseCurrentOCPItemsChanged()
            RaiseEvent CurrentOCPItemsChanged(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
