Imports System.Threading
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Why a log is being scheduled or changed.</summary>
    Public Enum ScheduleReasonEnum
        Auto
        ScheduleAhead
    End Enum

    ''' <summary>Which details are read with the display items.</summary>
    Public Enum ReadDisplayItemsInfoEnum
        None = 0
    End Enum

    ''' <summary>The hour start item of a log's hour: the item at index 0, and whether the hour's adverts were merged in.</summary>
    Public Class LogHourStartItem
        ''' <summary>
        ''' The UTC hour written as yyyyMMddHH (see LogItemSequence). HourStartUtc and ToString
        ''' parse it back, so it must hold a real hour; 0 does not parse.
        ''' </summary>
        Public Property SequenceBase As Integer
        Public Property Reference As Integer
        Public Property AdvertsMerged As Boolean

        Public ReadOnly Property HourStartUtc As Date
            Get
                Return LogItemSequence.GetUtcDateTimeFromSequenceBase(SequenceBase)
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Shows the hour start in local time with the current culture's general short date and
            ' time pattern, for example in lists of hours.
            Return HourStartUtc.ToLocalTime.ToString("g")
        End Function
    End Class

    ''' <summary>Which log item to delete; a soft delete only marks it (it can be restored).</summary>
    Public Class DeleteLogItemParams
        Public ReadOnly Property Reference As Integer
        Public ReadOnly Property SoftDelete As Boolean
        ''' <summary>A voice link item's own media item is deleted with it.</summary>
        Public Property DeleteVoiceLinkMediaItem As Boolean

        ''' <summary>
        ''' Reference and SoftDelete are fixed here. DeleteVoiceLinkMediaItem stays False unless set
        ''' after construction, before the params go to DeleteItemAsync.
        ''' </summary>
        Public Sub New(reference As Integer, softDelete As Boolean)
            Me.Reference = reference
            Me.SoftDelete = softDelete
        End Sub
    End Class

    Partial Public Class ILog
        ''' <summary>The index of an hour's start item.</summary>
        Public Const SequenceHourStartIndex As Integer = 0
        ''' <summary>An index after every item of an hour.</summary>
        Public Const SequenceLastHourIndex As Integer = Integer.MaxValue

        Public Property StationId As Integer
        Public Property StationSettings As StationSettings
        Public Property StationInfo As StationInfo
        ''' <summary>The state of the station's audio engine playing this log (a MyriadPlayoutCore6.QaeState), Nothing when none plays it.</summary>
        Public Property QaeState As Object

        ''' <summary>
        ''' The date goes straight into the sequence base without ToUniversalTime. The caller must
        ''' pass a UTC date, or the local hour is taken as the UTC hour. Minutes and seconds are
        ''' dropped, so any time in an hour gives index 0 of that hour.
        ''' </summary>
        Public Shared Function GetSequenceWithHourStartIndex(utc As Date) As LogItemSequence
            Return New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(utc), SequenceHourStartIndex)
        End Function

        ''' <summary>
        ''' Unlike GetSequenceWithHourStartIndex, this converts first. A Local (or Unspecified,
        ''' treated as local) date is moved to UTC before its hour is taken. Paired with the hour
        ''' start form, it bounds whole hours for ReadItems or ReadDisplayItemsAsync.
        ''' </summary>
        Public Shared Function GetSequenceWithLastIndex(utc As Date) As LogItemSequence
            Return New LogItemSequence(LogItemSequence.GetSequenceBaseFromUtcDateTime(utc.ToUniversalTime), SequenceLastHourIndex)
        End Function

        ''' <summary>
        ''' Items are read between two sequences. With the start from GetSequenceWithHourStartIndex
        ''' and the end from GetSequenceWithLastIndex, the range takes in every item of the hours
        ''' between them.
        ''' </summary>
        Public MustOverride Function ReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItemAdditionalInfoEnum, titleFilter As String, silentMode As Boolean) As LogItems
        Public MustOverride Function ReadItemSequence(reference As Integer) As LogItemSequence
        Public MustOverride Function ReadItemSequenceByOffset(sequenceBase As Integer, startIndex As Integer, offset As Integer, silentMode As Boolean) As LogItemSequence
        Public MustOverride Function ReadFirstItemSequenceAfterTime(utc As Date) As LogItemSequence
        Public MustOverride Function ReadLastSequence() As LogItemSequence
        Public MustOverride Function ReadHourStartItem(sequenceBase As Integer, silentMode As Boolean) As LogHourStartItem

        ''' <summary>
        ''' Turns the date into its hour's sequence base and calls the abstract overload. No UTC
        ''' conversion is done here, so the caller passes UTC. Any minute within an hour finds the
        ''' same start item.
        ''' </summary>
        Public Function ReadHourStartItem(utc As Date, silentMode As Boolean) As LogHourStartItem
            Return ReadHourStartItem(LogItemSequence.GetSequenceBaseFromUtcDateTime(utc), silentMode)
        End Function

        ''' <summary>
        ''' Works on times, not sequence bases. Each returned LogHourStartItem carries its own
        ''' SequenceBase, which turns back into HourStartUtc.
        ''' </summary>
        Public MustOverride Function ReadHourStartItemsAsync(startUtc As Date, endUtc As Date, cancellationToken As CancellationToken, silentMode As Boolean) As Task(Of List(Of LogHourStartItem))
        Public MustOverride Function ReadDisplayItemsAsync(startSequence As LogItemSequence, endSequence As LogItemSequence, cancellationToken As CancellationToken, silentMode As Boolean) As Task(Of ReadDisplayItemsResult)
        Public MustOverride Function ReadDisplayItemsForHoursAsync(startSequenceBase As Integer, endSequenceBase As Integer, populateMissingSequences As Boolean, info As ReadDisplayItemsInfoEnum, cancellationToken As CancellationToken, silentMode As Boolean) As Task(Of List(Of LogItem))
        Public MustOverride Function GetNewLogItemFromMediaItem(mediaItem As MediaItem) As LogItem
        Public MustOverride Function GetNewLogItemFromMediaId(mediaId As Integer) As LogItem
        Public MustOverride Function GetInsertSequenceAfter(sequence As LogItemSequence, allowNextHour As Boolean, makeRoom As Boolean) As LogItemSequence
        Public MustOverride Function GetInsertSequenceBefore(sequence As LogItemSequence, allowPreviousHour As Boolean, makeRoom As Boolean) As LogItemSequence
        Public MustOverride Function WriteNewItem(item As LogItem, silentMode As Boolean) As Boolean
        Public MustOverride Function SetItemChainTypeAsync(sequence As LogItemSequence, chainType As LogItemChainTypeEnum, silentMode As Boolean) As Task(Of Boolean)
        Public MustOverride Function SetAllItemsInHourChainTypeAsync(hourSequence As LogItemSequence, chainType As LogItemChainTypeEnum, silentMode As Boolean) As Task(Of Boolean)
        ''' <summary>
        ''' Whether the item is marked or removed, and whether a voice link's media goes with it,
        ''' comes from the params. The item is named by reference, not by sequence.
        ''' </summary>
        Public MustOverride Function DeleteItemAsync(params As DeleteLogItemParams, silentMode As Boolean) As Task(Of Boolean)
        Public MustOverride Function RestoreItemAsync(reference As Integer, silentMode As Boolean) As Task(Of Boolean)
        Public MustOverride Function WriteBillboardFileAsync(items As List(Of LogItem)) As Task(Of Boolean)
    End Class
End Namespace
