' Three async operations push now-playing data for the selected station: the current and next log
' items, the show information, and social messages. Each one checks its input, then
' authentication, then an open application database, then a selected station, in that order. At
' the first check that fails it returns a failed BooleanResult carrying a resource message. The
' first two store the data for the station through static MyriadConnectionBase calls before
' passing it on to the station's connections, audio engine and split manager. Only the log-item
' method can wait for those sends; the other two start them without awaiting.
Imports System.Threading
Imports Microsoft.AspNet.SignalR.Client
Imports GaldeLio.Common6
Imports GaldeLio.Common6.ExceptionExt
Imports GaldeLio.Common6.Math
Imports GaldeLio.Common6.Media
Imports GaldeLio.Common6.SignalRClient
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Collections
Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.ObjectModel
Imports GaldeLio.MyriadPlayoutCore6.QnxtAudioEngine
Imports GaldeLio.MyriadCore6.ObjectModel
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.AdvertBreaks
Imports GaldeLio.MyriadDatabaseCore6.ObjectModel
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadPlayoutCore6.Connections.Grpc
Imports Grpc.Core

Namespace Connections.SignalR

Partial Public Class PlayoutManager
    Inherits EngineManagerBase(Of IPlayoutManagerCallback)
    Implements IPlayoutManager

#Region " SetCurrentAndNextLogItems() region "

    ''' <summary>
    ''' Splits the list into a current item and the items after it, stores them for the station,
    ''' then starts a send on every external connection and on the split manager if it is connected.
    ''' With awaitCompletion True, a failing send surfaces as an exception from Task.WhenAll, not as
    ''' a failed result.
    ''' </summary>
    Public Async Function SetCurrentAndNextLogItems(ByVal currentItems As System.Collections.Generic.List(Of LogItem), ByVal awaitCompletion As Boolean) As Task(Of BooleanResult) Implements IPlayoutManager.SetCurrentAndNextLogItems

        ' An empty list passes this check; FirstOrDefault then gives Nothing as the current item.
        If currentItems Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoInformationReceivedText)
        If Not IsAuthenticated() Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)

        ' Find the selected station...
        Dim database As MyriadDatabase = My.Application?.MyriadDatabase
        If database Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)

        Dim selectedStation As ActiveStationInfo = GetSelectedStation()
        If selectedStation Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)

        Dim activeStation As ActiveStationInfo = selectedStation

        ' Update log items...
        Dim firstItem As LogItem = currentItems.FirstOrDefault()
        ' Example: three items give item 0 as current and items 1 and 2 as next. A single item
        ' gives Nothing as next, not an empty list.
        Dim nextItems As System.Collections.Generic.List(Of LogItem) = If(currentItems.Count > 1, currentItems.Skip(1).ToList(), Nothing)
        ' Stored before the sends below, which take no arguments of their own.
        Call MyriadConnectionBase.SetCurrentLogItems(activeStation.MyriadDatabase, activeStation.StationInfo.StationId, firstItem, nextItems)

        Dim tasks As New System.Collections.Generic.List(Of Task)

        For Each connection As MyriadConnectionBase In activeStation.ExternalConnections
            Dim sendTask As Task = connection.SendCurrentAndNextLogItemsAsync()
            ' Nothing returns are left out because Task.WhenAll throws on a null entry in its
            ' list.
            If sendTask IsNot Nothing Then tasks.Add(sendTask)
        Next

        ' Here the split manager must also be connected; the other two methods only check that it
        ' exists.
        If activeStation.SplitManager IsNot Nothing AndAlso activeStation.SplitManager.IsConnected Then
            Dim sendTask As Task = activeStation.SplitManager.SendCurrentAndNextLogItemsAsync
            If sendTask IsNot Nothing Then tasks.Add(sendTask)
        End If

        ' With no tasks gathered, Task.WhenAll completes at once.
        If awaitCompletion Then
            ' Wait for pending tasks...
            Await Task.WhenAll(tasks)
        Else
            ' Sends that are not awaited keep running after the method returns, and their failures
            ' are not reported to the caller.
            Await Task.CompletedTask
        End If

        activeStation = Nothing

        Return New BooleanResult(True)

    End Function

#End Region

#Region " SetCurrentShowInformation() region "

    ''' <summary>
    ''' Stores the show information for the station, asks the audio engine to refresh its
    ''' now-playing data with the PlanInfoChanged reason, and forwards the information to the split
    ''' manager. Neither call is awaited, so success means only that they were started.
    ''' </summary>
    Public Async Function SetCurrentShowInformation(ByVal info As GaldeLio.MyriadCore6.NowPlaying.ShowInformation) As Task(Of BooleanResult) Implements IPlayoutManager.SetCurrentShowInformation

        If info Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoInformationReceivedText)
        If Not IsAuthenticated() Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)

        ' Find the selected station...
        Dim database As MyriadDatabase = My.Application?.MyriadDatabase
        If database Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)

        Dim selectedStation As ActiveStationInfo = GetSelectedStation()
        If selectedStation Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)

        Dim activeStation As ActiveStationInfo = selectedStation

        ' Update show information...
        Call MyriadConnectionBase.SetShowInformation(activeStation.StationInfo.StationId, info)

        ' The null-conditional call skips the refresh for a station that has no audio engine.
        activeStation.Qae?.UpdateNowPlayingInformationAsync(False, True, MyriadPlayoutCore6.QnxtAudioEngine.UpdateReasonEnum.PlanInfoChanged)

        ' Unlike the log-item path, the split manager is not checked for a connection here.
        If activeStation.SplitManager IsNot Nothing Then
            activeStation.SplitManager.SendCurrentShowInfoAsync()

            Await Task.CompletedTask
        End If

        activeStation = Nothing

        Return New BooleanResult(True)

    End Function

#End Region

#Region " SendSocialMessage() region "

    ''' <summary>
    ''' Passes the message to the audio engine and, tagged with its source, to the split manager.
    ''' Only reference is validated, so a null or blank message is forwarded as it is.
    ''' </summary>
    Public Async Function SendSocialMessage(ByVal reference As String, ByVal message As String, ByVal source As GaldeLio.MyriadPlayoutCore6.Connections.SendSocialMessageSourceEnum) As Task(Of BooleanResult) Implements IPlayoutManager.SendSocialMessage

        If String.IsNullOrWhiteSpace(reference) Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoInformationReceivedText)
        If Not IsAuthenticated() Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)

        ' Find the selected station...
        Dim database As MyriadDatabase = My.Application?.MyriadDatabase
        If database Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)

        Dim selectedStation As ActiveStationInfo = GetSelectedStation()
        If selectedStation Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)

        Dim activeStation As ActiveStationInfo = selectedStation

        activeStation.Qae?.SendSocialMessage(reference, message)

        If activeStation.SplitManager IsNot Nothing Then
            activeStation.SplitManager.SendSocialMessageAsync(reference, message, source)

            Await Task.CompletedTask
        End If

        activeStation = Nothing

        Return New BooleanResult(True)

    End Function

#End Region

End Class

End Namespace
