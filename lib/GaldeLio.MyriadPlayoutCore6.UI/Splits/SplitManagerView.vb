Imports GaldeLio.MyriadPlayoutCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Splits

Namespace GaldeLio.MyriadPlayoutCore6.UI.Splits
    ''' <summary>The split manager tile: the connection's status, its controller, the break that goes out and the split groups.</summary>
    Public Class SplitManagerView
        Inherits SplitViewBase
        Implements IViewTileSplitManager

        ''' <summary>
        ''' The Handles methods below are wired to this WithEvents field. Assigning it through the
        ''' SplitManager setter unhooks them from the previous manager and hooks them to the new
        ''' one, so only the manager being shown refreshes the tile.
        ''' </summary>
        Public Overrides ReadOnly Property TileTitle As String = "Split Manager"

        Private WithEvents _SplitManager As SplitManager
        Public Property SplitManager As SplitManager Implements IViewTileSplitManager.SplitManager
            Get
                Return _SplitManager
            End Get
            Set(value As SplitManager)
                _SplitManager = value
                ' Refreshing here shows the new manager's lines at once. Setting Nothing shows "No
                ' split manager".
                RefreshDetails()
            End Set
        End Property

        ''' <summary>
        ''' Each of the three manager events just rebuilds every line. RefreshDetails hands the work
        ''' to the tile's dispatcher, so these events may arrive on any thread.
        ''' </summary>
        Private Sub Manager_ConnectionStatusChangedEvent(sender As MyriadConnectionBase, newStatus As IMyriadConnection.StatusEnum) Handles _SplitManager.ConnectionStatusChangedEvent
            RefreshDetails()
        End Sub

        Private Sub Manager_SplitGroupsInformation(sender As ISplitManager, e As SplitGroupInfoEventArgs) Handles _SplitManager.SplitGroupsInformation
            RefreshDetails()
        End Sub

        Private Sub Manager_SplitBreakNotification(sender As ISplitManager, e As SplitBreakNotificationEventArgs) Handles _SplitManager.SplitBreakNotification
            RefreshDetails()
        End Sub

        Protected Overrides Function GetDetails() As IEnumerable(Of String)
            If _SplitManager Is Nothing Then Return {"No split manager"}
            Dim lines As New List(Of String) From {
                $"Status: {_SplitManager.StatusCaption}",
                $"Controller: {If(_SplitManager.SplitController?.RemoteConnectionId, "none")}"}
            Dim currentBreak = _SplitManager.GetCurrentBreak
            ' A break time is listed only when it is later than Date.MinValue, so a MinValue
            ' result adds no line. A listed time is converted to local time and shown as HH:mm:ss.
            If currentBreak > Date.MinValue Then lines.Add($"Break: {currentBreak.ToLocalTime:HH:mm:ss}")
            ' Adds one line per group in the order the manager returns them, for example "Group 2:
            ' North".
            lines.AddRange(From g In _SplitManager.GetSplitGroupsInformation Select $"Group {g.GroupId}: {g.Name}")
            Return lines
        End Function
    End Class
End Namespace
