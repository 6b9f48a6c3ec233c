Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>Reading the station's log ahead of the items playing, and handing its playback to another location.</summary>
    Partial Public Class QnxtAudioEngine
        ''' <summary>Hours looked through for the next items before the log counts as ended.</summary>
        Private Const ReadAheadHours As Integer = 24

        Private _TransferDestination As LocationInfo

        ''' <summary>
        ''' Reads the rest of the hour of the next read sequence into the pending items, or else the
        ''' first of the following hours that holds items; the next read goes on after the last item
        ''' read. False when none of them holds an item.
        ''' </summary>
        Private Function ReadNextLogItems() As Boolean
            Dim start = _NextReadSequence
            For hoursRead = 1 To ReadAheadHours
                Dim items As LogItems = Nothing
                Try
                    items = FullLog?.ReadItems(start, New LogItemSequence(start.SequenceBase, MyriadLog.SequenceLastHourIndex), LogItemAdditionalInfoEnum.All, "", True)
                Catch ex As InvalidOperationException
                    ' The database isn't open.
                End Try
                HasDatabaseConnectionIssue = items Is Nothing
                If items Is Nothing Then Return False
                If items.Count > 0 Then
                    For Each item In items
                        _PendingLogItems.Enqueue(item)
                    Next
                    Dim last = items(items.Count - 1).ItemSequence
                    _NextReadSequence = New LogItemSequence(last.SequenceBase, last.SequenceIndex + 1)
                    Return True
                End If
                start = New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(LogItemSequence.GetUtcDateTimeFromSequenceBase(start.SequenceBase).AddHours(1)), 0)
            Next
            Return False
        End Function

        ''' <summary>Asks for the log's playback to go to the destination; it goes when the transfer is completed.</summary>
        Public Function RequestSmartTransferToLocationAsync(destination As LocationInfo, silentMode As Boolean) As Task(Of Boolean)
            If destination Is Nothing OrElse Not QaeState.IsRunning OrElse TransferStatus = TransferStatusEnum.Requested Then Return Task.FromResult(False)
            _TransferDestination = destination
            TransferStatus = TransferStatusEnum.Requested
            Return Task.FromResult(True)
        End Function

        Public Function CancelSmartTransferAsync() As Task(Of Boolean)
            If TransferStatus <> TransferStatusEnum.Requested Then Return Task.FromResult(False)
            _TransferDestination = Nothing
            TransferStatus = TransferStatusEnum.None
            Return Task.FromResult(True)
        End Function

        ''' <summary>The destination has taken the log: this engine stands by and tells who took it.</summary>
        Public Async Function CompleteSmartTransferAsync() As Task(Of Boolean)
            If TransferStatus <> TransferStatusEnum.Requested Then Return False
            Await ChangeModeAsync(New IQae.ChangeModeParams With {.StartSequence = CurrentStartSequence, .NewMode = DbCoreShared.QaeModeEnum.Standby, .Reason = IQae.ChangeModeReasonEnum.Command, .SilentMode = True}).ConfigureAwait(False)
            TransferStatus = TransferStatusEnum.Completed
            RaiseEvent LogPlaybackTransferred(Me, _TransferDestination.LocationId)
            Return True
        End Function
    End Class
End Namespace
