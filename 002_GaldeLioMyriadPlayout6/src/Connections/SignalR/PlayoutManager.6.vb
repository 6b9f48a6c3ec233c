' Exposes remote commands that act on the selected station's Qae: play, dump or toggle the chain
' type of an active item, and start or complete a smart transfer to another location. Every method
' first records a metrics event. It then runs the same guard chain in a fixed order:
' authenticated, database open, station selected, and a Qae with a state. The first failing guard
' returns a BooleanResult of False carrying that guard's localised message. When every guard
' passes, the method awaits one Qae operation and wraps its Boolean outcome, so callers get either
' a success flag or the reason nothing was attempted.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.CommandLine
Imports GaldeLio.Common6.Navigation
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR
Imports GaldeLio.MyriadPlayoutCore6.QnxtAudioEngine

Namespace Connections.SignalR
Partial Public Class PlayoutManager
  Inherits EngineManagerBase(Of IPlayoutManagerCallback)
  Implements IPlayoutManager

#Region "QaeWithId"
  Async Function QaeRequestPlayItem(itemIndex As Integer, reason As QaeGoReasonEnum) As Task(Of BooleanResult) Implements IPlayoutManager.QaeRequestPlayItem
    MetricsWatcher.TrackEvent("QaeRequestPlayItem")

    If Not IsAuthenticated() Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
    ' The null-conditional means a missing application object also yields Nothing here, so it gets
    ' the same no-database message as a closed database.
    If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
    Dim station = GetSelectedStation()
    If station Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)
    Dim qae = station.Qae
    ' One check covers both a station without a Qae and a Qae whose state is not yet set.
    If qae?.QaeState Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)

    ' itemIndex and reason are passed through unchanged, so the result is exactly what
    ' RequestToPlayItemAsync reports.
    Dim result As Boolean = Await qae.RequestToPlayItemAsync(itemIndex, reason)

    Return New BooleanResult(result)
  End Function

  Async Function QaeDumpItem(itemIndex As Integer, dumpType As QaeBase.DumpTypeEnum) As Task(Of BooleanResult) Implements IPlayoutManager.QaeDumpItem
    MetricsWatcher.TrackEvent("QaeDumpItem")

    If Not IsAuthenticated() Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
    If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
    Dim station = GetSelectedStation()
    If station Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)
    Dim qae = station.Qae
    If qae?.QaeState Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)

    ' The third argument is fixed at True for every remote dump request.
    Dim result = Await qae.DumpItemAsync(itemIndex, dumpType, True)

    Return New BooleanResult(result)
  End Function

  Async Function QaeToggleItemChainType(itemIndex As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.QaeToggleItemChainType
    MetricsWatcher.TrackEvent("QaeToggleItemChainType")

    If Not IsAuthenticated() Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
    If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
    Dim station = GetSelectedStation()
    If station Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)
    Dim qae = station.Qae
    If qae?.QaeState Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
    With qae
      ' When ActiveItems is Nothing the null-conditional yields Nothing, and that Nothing item is
      ' still handed to ToggleItemChainTypeAsync.
      Dim item = .ActiveItems?.QaeItems(itemIndex)
      Dim result = Await .ToggleItemChainTypeAsync(item)

      Return New BooleanResult(result)
    End With
  End Function

#End Region

#Region "QaeSmartTransfer"

  ''' <summary>
  ''' Beyond the shared guards, a transfer also needs the Qae to be running, to hold on-air control,
  ''' and a destination location that exists and has smart transfer mode enabled.
  ''' </summary>
  Async Function QaeStartSmartTransfer(destinationLocationId As Integer) As Task(Of BooleanResult) Implements IPlayoutManager.QaeStartSmartTransfer
    MetricsWatcher.TrackEvent("QaeStartSmartTransfer")

    If Not IsAuthenticated() Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
    If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)

    Dim station = GetSelectedStation()
    If station Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)

    Dim qae = station.Qae
    If qae?.QaeState Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)
    If Not qae.QaeState.IsRunning Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.CommandResources.QaeLogPlaybackNotRunningText)
    If Not qae.OnAirControl.IsController Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.CommandResources.QaeDoesNotHaveOnAirControlText)


    ' The destination is read only after the Qae checks pass, so a failed Qae check costs no
    ' database read.
    Dim destinationLocation = Await My.Application.MyriadDatabase.ReadLocationInfoAsync(destinationLocationId, True)
    If destinationLocation Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.CommandResources.QaeDestinationLocationNotFoundText)
    If Not destinationLocation.HasQaeSmartTransferMode Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.CommandResources.QaeDestinationLocationNotConfiguredForSmartTransferText)


    With qae
      ' The first active item is treated as the current one. With 8 seconds left on the main item
      ' and that item not paused, the request is refused. With 12 seconds left, or with the item
      ' paused, it goes ahead.
      Const timeRemainingToStartTransferNevisPlay As Integer = 10
      ' With no active items, both the time check and the chain change are skipped, and the
      ' transfer is requested directly.
      If .ActiveItems.ItemsCount > 0 Then
        Dim currentItem = .ActiveItems.QaeItems.FirstOrDefault()

        If .QaeState.MainItemTimeRemaining < TimeSpan.FromSeconds(timeRemainingToStartTransferNevisPlay) AndAlso (currentItem IsNot Nothing AndAlso currentItem.IsPaused = False) Then
          Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ThereNotEnoughTimeLeftOnCurrentItemToStartTransferText)
        End If

        ' If currentItem or its LogItem is Nothing, the comparison yields Nothing, which If treats
        ' as False. Only an item whose chain type is None is switched, and the switch is awaited
        ' so it is complete before the transfer request starts.
        If currentItem?.LogItem?.ChainType = LogItemChainTypeEnum.None Then
          Await qae.ChangeItemChainTypeAsync(currentItem, LogItemChainTypeEnum.InProgress)
        End If
      End If


      Dim result = Await .RequestSmartTransferToLocationAsync(destinationLocation, True)

      Return New BooleanResult(result)
    End With
  End Function

  ''' <summary>
  ''' Only the shared guards apply here. The running and on-air control checks that precede a start
  ''' are not repeated.
  ''' </summary>
  Async Function QaeCompleteSmartTransfer() As Task(Of BooleanResult) Implements IPlayoutManager.QaeCompleteSmartTransfer
    MetricsWatcher.TrackEvent("QaeCompleteSmartTransfer")

    If Not IsAuthenticated() Then Return New BooleanResult(False, Localisation.My.Resources.GeneralResources.NotAuthenticatedText)
    If My.Application?.MyriadDatabase Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.NoDatabaseOpenText)
    Dim station = GetSelectedStation()
    If station Is Nothing Then Return New BooleanResult(False, MyriadDatabaseCore6.My.Resources.DatabaseResources.StationNotOpenText)
    Dim qae = station.Qae
    If qae?.QaeState Is Nothing Then Return New BooleanResult(False, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.NoQaeText)

    Dim result = Await qae.CompleteSmartTransferAsync()

    Return New BooleanResult(result)
  End Function
#End Region

End Class
End Namespace
