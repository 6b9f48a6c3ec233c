Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>The engine's items' chain types, and what it tells the outside connections and the splits.</summary>
    Partial Public Class QnxtAudioEngine

        ''' <summary>Sets the chain type of the item's log item; False for an item without one.</summary>
        Public Function ChangeItemChainTypeAsync(item As QaeBaseItem, chainType As LogItemChainTypeEnum) As Task(Of Boolean)
            If item Is Nothing OrElse Not item.HasChainType Then Return Task.FromResult(False)
            If item.LogItem.ChainType <> chainType Then
                item.LogItem.ChainType = chainType
                RaiseEvent ActiveItemLogItemUpdatedEvent(Me, New QaeItemEventArgs(item))
            End If
            Return Task.FromResult(True)
        End Function

        ''' <summary>A main-chain item leaves the chain; any other joins it.</summary>
        Public Function ToggleItemChainTypeAsync(item As QaeBaseItem) As Task(Of Boolean)
            If item Is Nothing OrElse Not item.HasChainType Then Return Task.FromResult(False)
            Return ChangeItemChainTypeAsync(item, If(item.LogItem.ChainType = LogItemChainTypeEnum.Main, LogItemChainTypeEnum.None, LogItemChainTypeEnum.Main))
        End Function

        ''' <summary>
        ''' Sets the station's now-playing items (the item that started last, then those waiting) when
        ''' the items changed, and sends the items and/or the show information to the outside
        ''' connections and the splits, unless on-air control holds the updates back.
        ''' </summary>
        Public Async Function UpdateNowPlayingInformationAsync(logItemsChanged As Boolean, showInfoChanged As Boolean, reason As UpdateReasonEnum) As Task
            Try
                If logItemsChanged Then
                    Dim items = ActiveItems.GetAllItems().Where(Function(i) Not i.IsCompleted AndAlso i.LogItem IsNot Nothing).ToList()
                    Dim current = items.LastOrDefault(Function(i) i.HasStarted > 0)
                    MyriadConnectionBase.SetCurrentLogItems(MyriadDatabase, StationId, current?.LogItem, items.Where(Function(i) i.HasStarted = 0).Select(Function(i) i.LogItem).ToList())
                End If
                If OnAirControl IsNot Nothing AndAlso Not OnAirControl.IsSendingInformationUpdatesEnabled Then Return
                For Each connection In _ExternalConnections.ToList()
                    If logItemsChanged Then Await connection.SendCurrentAndNextLogItemsAsync().ConfigureAwait(False)
                    If showInfoChanged Then Await connection.SendCurrentShowInfoAsync().ConfigureAwait(False)
                Next
                If _SplitManager IsNot Nothing Then
                    If logItemsChanged Then Await _SplitManager.SendCurrentAndNextLogItemsAsync().ConfigureAwait(False)
                    If showInfoChanged Then Await _SplitManager.SendCurrentShowInfoAsync().ConfigureAwait(False)
                End If
            Catch ex As Exception
                ReportError($"sending the now playing information ({reason})", ex, True)
            End Try
        End Function

        ''' <summary>Passes a social media message on to the outside connections.</summary>
        Public Sub SendSocialMessage(reference As String, message As String)
            For Each connection In _ExternalConnections.ToList()
                connection.SendSocialMessageAsync(reference, message, SendSocialMessageSourceEnum.None)
            Next
        End Sub

    End Class
End Namespace
