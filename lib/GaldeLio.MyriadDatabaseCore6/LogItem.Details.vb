Imports GaldeLio.MyriadMediaEngineCore6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Where a log item is in its life: played, cleared by the scheduler, or waiting.</summary>
    <Flags>
    Public Enum LogItemStatusEnum
        None = 0
        Played = 1
        Cleared = 2
        Pending = 4
    End Enum

    ''' <summary>How a log item is played.</summary>
    <Flags>
    Public Enum LogItemFlagsEnum
        None = 0
        Live = 1
    End Enum

    Partial Public Class LogItem
        ''' <summary>When the item was scheduled to start (UTC); the items of an advert break share it.</summary>
        Public Property ReferenceDateTimeUtc As Date
        Public Property ItemTitleId As Integer
        Public Property ItemStatus As LogItemStatusEnum
        Public Property ItemFlags As LogItemFlagsEnum
        Public Property CreatedDateTime As Date
        Public Property LastEditLocationId As Integer
        Public Property LastMajorEditAction As Integer
        Public Property PlayedDateTime As Date?
        Public Property PlayedLength As TimeSpan?
        Public Property PlayedLocation As Integer
        Public Property PlayingState As Integer
        Public Property PlayingLocation As Integer
        Public Property AutoTrimMode As Integer
        Public Property AutoTrim As TimeSpan
        Public Property AutoTrimPlayRate As Double = 1.0
        ''' <summary>The item's information fields, indexed 1 to 6.</summary>
        Public Property Information As Integer() = New Integer(6) {}
        Public Property InformationString As String() = Enumerable.Repeat("", 7).ToArray
        Public Property StartOffset As TimeSpan?
        Public Property ExtroOffset As TimeSpan
        Public Property VolumePoints As New List(Of MediaVolumePoint)
        Public Property ActualLength As TimeSpan
        ''' <summary>A length the item plays for whatever its media's length.</summary>
        Public Property ForceMainLength As TimeSpan?

        ''' <summary>A copy of the item that shares nothing with it.</summary>
        Public Function DeepCopy() As LogItem
            Return JsonConvert.DeserializeObject(Of LogItem)(JsonConvert.SerializeObject(Me))
        End Function
    End Class
End Namespace
