Namespace GaldeLio.MyriadDatabaseCore6.UI.Scheduling
    ''' <summary>A station's scheduled log between two hours: the items of each hour, read from its log.</summary>
    Public Class ScheduleLogView
        Inherits ViewTileBase
        Implements IViewTileDatabase

        Public Property MyriadDatabase As MyriadDatabase Implements IViewTileDatabase.MyriadDatabase
        Public Property AppCallback As IAppCallback Implements IViewTileDatabase.AppCallback
        ''' <summary>What the view is used for (the mode the scheduling request names).</summary>
        Public Property Mode As Integer
        Public Property StartHourUtc As Date
        Public Property EndHourUtc As Date

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            Dim items = MyriadDatabase?.GetSharedPlayoutLog(StationId, True)?.ReadItems(ILog.GetSequenceWithHourStartIndex(StartHourUtc), ILog.GetSequenceWithLastIndex(EndHourUtc), LogItemAdditionalInfoEnum.None, Nothing, True)
            If items Is Nothing Then Return {}
            Return items.Select(Function(i) $"{LogItemSequence.GetUtcDateTimeFromSequenceBase(i.ItemSequence.SequenceBase).ToLocalTime:HH:mm}  {i.ItemTitle}")
        End Function
    End Class
End Namespace
