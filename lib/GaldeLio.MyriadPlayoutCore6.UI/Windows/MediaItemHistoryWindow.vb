Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The items a station's log will play from now on (the next day), in a window.</summary>
    Public Class MediaItemHistoryWindow
        Inherits Window

        Private ReadOnly _Items As New ListBox

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property StationId As Integer
        Public ReadOnly Property AppCallback As IAppCallback

        Sub New(database As MyriadDatabase, stationId As Integer, appCallback As IAppCallback)
            MyriadDatabase = database
            Me.StationId = stationId
            Me.AppCallback = appCallback
            Content = _Items
        End Sub

        ''' <summary>Reads the log items from now to a day ahead; False when the station's log can't be read.</summary>
        Public Async Function LoadInformationAsync(silentMode As Boolean) As Task(Of Boolean)
            Dim log = MyriadDatabase?.GetSharedPlayoutLog(StationId, silentMode)
            If log Is Nothing Then Return False
            Dim now = Date.UtcNow
            Dim items = Await Task.Run(Function() log.ReadItems(log.ReadFirstItemSequenceAfterTime(now), ILog.GetSequenceWithLastIndex(now.AddDays(1)), LogItemAdditionalInfoEnum.None, Nothing, silentMode))
            If items Is Nothing Then Return False
            _Items.ItemsSource = items.Select(Function(i) i.ItemTitle).ToList
            Return True
        End Function
    End Class
End Namespace
