Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>
    ''' A set of media items of the Myriad database to keep in sync. Once initialised, the group
    ''' looks for changes to its media every NotificationDelay and tells its callback of them.
    ''' </summary>
    Public MustInherit Class MediaSyncGroupBase
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Set by Initialise and called from the timer's thread-pool callback, not from the
        ''' caller's thread.
        ''' </summary>
        Private _Callback As IMediaSyncGroupCallback
        ''' <summary>
        ''' A System.Threading.Timer whose ticks run on the thread pool. It is Nothing while the
        ''' group is stopped or was started without a delay or database.
        ''' </summary>
        Private _ChangeTimer As Timer
        ''' <summary>
        ''' The start of the next change-check window. It moves forward only after a check succeeds.
        ''' </summary>
        Private _LastChangeCheckUtc As Date

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub NotifyPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Each new instance gets a fresh GUID. ReadFromXElement keeps it when the XML holds none.
        ''' </summary>
        Public Property GUID As Guid = Guid.NewGuid
        Public Property GroupId As Integer
        Public Property LastSyncDateUtc As Date?
        ''' <summary>
        ''' Zero or less means Initialise starts no timer, so no changes are reported.
        ''' </summary>
        Public Property NotificationDelay As TimeSpan

        Public MustOverride ReadOnly Property SyncItemType As SyncItemTypesEnum
        Public MustOverride ReadOnly Property Description As String

        Public ReadOnly Property SyncItemTypeDescription As String
            Get
                ' The enum field is looked up by the member's name. Its DescriptionAttribute text
                ' is used when present, otherwise the name itself.
                Dim field = GetType(SyncItemTypesEnum).GetField(SyncItemType.ToString)
                Dim attribute = CType(System.Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute)
                Return If(attribute?.Description, SyncItemType.ToString)
            End Get
        End Property

        ''' <summary>
        ''' JsonIgnore keeps the live database, the state flags and the change count out of
        ''' serialised settings.
        ''' </summary>
        <JsonIgnore>
        Public Property MyriadDatabase As MyriadDatabase

        ''' <summary>
        ''' Backed by _IsInitialised, which is set by Initialise and cleared by Stop.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property IsInitialised As Boolean

        ''' <summary>
        ''' Backed by _ChangeCount, raised only through IncrementChange. Nothing shown here resets
        ''' it.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property ChangeCount As Integer

        ''' <summary>The SQL condition that picks this group's rows of the Media table.</summary>
        Protected MustOverride Function MediaCondition(command As SqlCommand) As String

        ''' <summary>
        ''' The group's media items and when each was last modified; with useLastSyncDate only those
        ''' modified since LastSyncDateUtc.
        ''' </summary>
        Public Overridable Function GetMediaItemsAsync(useLastSyncDate As Boolean) As Task(Of List(Of MediaItemModifiedInfo))
            ' With useLastSyncDate but no LastSyncDateUtc yet, no date filter is applied and the
            ' whole group is read.
            Return ReadMediaItemsAsync(If(useLastSyncDate, LastSyncDateUtc, Nothing))
        End Function

        Protected Async Function ReadMediaItemsAsync(modifiedSinceUtc As Date?) As Task(Of List(Of MediaItemModifiedInfo))
            Dim result As New List(Of MediaItemModifiedInfo)
            Using connection = Await MyriadDatabase.GetConnectionAsync(), command = connection.CreateCommand
                ' MediaCondition runs before the text is assigned and adds its own parameters to
                ' this same command. Its condition must stand on its own so that an AND can
                ' follow.
                command.CommandText = $"SELECT MediaId, LastModifiedUtc FROM Media WHERE {MediaCondition(command)}"
                If modifiedSinceUtc.HasValue Then
                    ' Strictly greater: an item modified exactly at the bound is not returned,
                    ' unlike the >= lower bound of deleted media.
                    command.CommandText &= " AND LastModifiedUtc > @ModifiedSinceUtc"
                    command.Parameters.AddWithValue("@ModifiedSinceUtc", modifiedSinceUtc.Value)
                End If
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        result.Add(New MediaItemModifiedInfo With {.MediaId = DatabaseMethods.SafeItem(reader, "MediaId", 0), .LastModifiedUtc = DatabaseMethods.SafeItem(reader, "LastModifiedUtc", Date.MinValue)})
                    End While
                End Using
            End Using
            Return result
        End Function

        ''' <summary>Starts looking for changes; the callback is told of each change found.</summary>
        Public Sub Initialise(callback As IMediaSyncGroupCallback)
            ' Stopping first means a second Initialise never leaves an earlier timer running.
            [Stop]()
            _Callback = callback
            ' The window starts now, so changes made before Initialise are not reported.
            _LastChangeCheckUtc = Date.UtcNow
            If NotificationDelay > TimeSpan.Zero AndAlso MyriadDatabase IsNot Nothing Then
                ' The first check comes one delay after starting, then one every delay; with 30
                ' seconds, at 30 s, 60 s and so on.
                _ChangeTimer = New Timer(AddressOf CheckForChanges, Nothing, NotificationDelay, NotificationDelay)
            End If
            ' IsInitialised becomes True even when no timer was started because of a zero delay or
            ' no database.
            _IsInitialised = True
        End Sub

        ''' <summary>
        ''' A timer callback may not throw, since an exception leaving an Async Sub ends the
        ''' process; all failures are caught below.
        ''' </summary>
        Private Async Sub CheckForChanges(state As Object)
            ' The time is taken before the read, so a change made while the read runs falls into
            ' the next window instead of being missed.
            Dim checkUtc = Date.UtcNow
            Try
                ' The callback is told once per check, however many items changed.
                If (Await ReadMediaItemsAsync(_LastChangeCheckUtc)).Count > 0 Then _Callback?.OnMyriadMediaChanged(Me)
                ' Only reached on success. After a failure the next check also covers the failed
                ' window.
                _LastChangeCheckUtc = checkUtc
            Catch ex As Exception
                ' Failures are reported through Append with the group's description, and checking
                ' goes on at the next tick.
                Append($"Sync group {Description}: checking for changes failed: {ex.Message}")
            End Try
        End Sub

        Public Sub IncrementChange()
            ' Interlocked so increments from several threads are not lost.
            Interlocked.Increment(_ChangeCount)
        End Sub

        Public Sub [Stop]()
            ' Disposing stops further ticks. A tick already running may still finish and call the
            ' callback.
            _ChangeTimer?.Dispose()
            _ChangeTimer = Nothing
            _IsInitialised = False
        End Sub

        Public Overridable Sub ReadFromXElement(element As XElement)
            ' The current GUID is the default, so XML without one keeps the constructor's fresh
            ' value.
            GUID = XmlFn.ReadSettingFromXml(element, "guid", GUID)
            GroupId = XmlFn.ReadSettingFromXml(element, "groupId", 0)
            Dim lastSync = XmlFn.ReadSettingFromXml(element, "lastSyncDateUtc", "")
            ' An empty or missing value gives Nothing. Otherwise RoundtripKind keeps the UTC kind
            ' of the "o" text that ToXElement writes.
            LastSyncDateUtc = If(lastSync = "", Nothing, CType(Date.Parse(lastSync, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind), Date?))
        End Sub

        Public Overridable Function ToXElement() As XElement
            ' itemType is written for readers of the file but is not read back by
            ' ReadFromXElement. An empty lastSyncDateUtc element matches ReadFromXElement's
            ' empty-string check.
            Return New XElement("syncGroup",
                                XmlFn.ToXElement(SyncItemType, "itemType"),
                                XmlFn.ToXElement(GUID, "guid"),
                                XmlFn.ToXElement(GroupId, "groupId"),
                                New XElement("lastSyncDateUtc", If(LastSyncDateUtc.HasValue, LastSyncDateUtc.Value.ToString("o"), "")))
        End Function
    End Class
End Namespace
