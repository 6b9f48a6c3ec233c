Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork

Namespace GaldeLio.MyriadPlayoutCore6.Splits
    ''' <summary>
    ''' A split player at a remote client, known by its SignalR connection id. What is sent to it is
    ''' raised as a Send* event, which the hub passes on to that connection.
    ''' </summary>
    Public Class RemoteSplitPlayer
        Inherits SplitPlayerBase

        Public Event SendSplitGroupAction(sender As RemoteSplitPlayer, e As SplitGroupActionEventArgs)
        Public Event SendSplitBreakAction(sender As RemoteSplitPlayer, e As SplitBreakActionEventArgs)
        Public Event SendNowPlayingInformation(sender As RemoteSplitPlayer, e As NowPlayingEventArgs)
        Public Event SendCurrentShowInformation(sender As RemoteSplitPlayer, e As ShowInformationEventArgs)
        Public Event SendSocialMessage(sender As RemoteSplitPlayer, e As SocialMediaMessageEventArgs)

        Public ReadOnly Property RemoteConnectionId As String
        Public Property RemoteStatus As SplitStatus

        Sub New(remoteConnectionId As String, info As ISplitManager.SplitsRegisterInformation, stationId As Integer)
            MyBase.New(stationId)
            Me.RemoteConnectionId = remoteConnectionId
            RemoteStatus = info?.CurrentStatus
        End Sub

        Public Overrides Sub PerformSplitGroupAction(e As SplitGroupActionEventArgs)
            RaiseEvent SendSplitGroupAction(Me, e)
        End Sub

        Public Overrides Sub PerformSplitBreakAction(e As SplitBreakActionEventArgs)
            RaiseEvent SendSplitBreakAction(Me, e)
        End Sub

        ''' <summary>Sends the station's show information; False when the station has none.</summary>
        Public Function SendCurrentShowInfoAsync() As Task(Of Boolean)
            Dim info = MyriadConnectionBase.GetStationCurrentInfo(StationId)
            If info Is Nothing Then Return Task.FromResult(False)
            RaiseEvent SendCurrentShowInformation(Me, New ShowInformationEventArgs(StationId, info.ShowInformation))
            Return Task.FromResult(True)
        End Function

        ''' <summary>Sends the station's current and next items, the players' own items first.</summary>
        Public Function SendCurrentAndNextLogItemsAsync() As Task
            Dim info = MyriadConnectionBase.GetStationCurrentInfo(StationId)
            If info IsNot Nothing Then RaiseEvent SendNowPlayingInformation(Me, New NowPlayingEventArgs(StationId, info.GetCurrentOcpLogItems(True)))
            Return Task.CompletedTask
        End Function

        Public Function SendSocialMessageAsync(destinations As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean)
            RaiseEvent SendSocialMessage(Me, New SocialMediaMessageEventArgs(destinations, message, source))
            Return Task.FromResult(True)
        End Function

        ''' <summary>The remote player's notice about a split group.</summary>
        Public Event SplitGroupNotification(sender As RemoteSplitPlayer, e As SplitGroupNotificationEventArgs)
        ''' <summary>The remote player's notice about a split break.</summary>
        Public Event SplitBreakNotification(sender As RemoteSplitPlayer, e As SplitBreakNotificationEventArgs)

        Public Sub HandlePlayerSplitGroupNotification(e As SplitGroupNotificationEventArgs)
            RaiseEvent SplitGroupNotification(Me, e)
        End Sub

        Public Sub HandleSplitBreakNotification(e As SplitBreakNotificationEventArgs)
            RaiseEvent SplitBreakNotification(Me, e)
        End Sub
    End Class
End Namespace
