Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Stations.Settings.Connections

Namespace GaldeLio.MyriadPlayoutCore6.Connections
    ''' <summary>An outside connection of a station (encoder service, OCP, splits).</summary>
    Public Interface IMyriadConnection
        ''' <summary>
        ''' In MyriadConnectionBase, ErrorWithIssue still counts as connected: IsConnected is True
        ''' for both Connected and ErrorWithIssue, and ErrorWithIssue is chosen when a connected
        ''' state has an issue caption set.
        ''' </summary>
        Enum StatusEnum
            Disconnected
            Connecting
            Connected
            ErrorWithIssue
        End Enum

        ''' <summary>
        ''' The sender is typed as the MyriadConnectionBase class rather than as this interface.
        ''' </summary>
        Event ConnectionStatusChangedEvent(sender As MyriadConnectionBase, newStatus As StatusEnum)

        ReadOnly Property StationId As Integer
        ReadOnly Property ConnectionType As ConnectionTypeEnum
        Property Settings As SettingsBase
        Property OnAirControl As OnAirControl
        Property CurrentUser As MyriadUser
        ReadOnly Property IsConnected As Boolean
        ReadOnly Property ConnectionStatus As StatusEnum
        Function RequestConnection(silentMode As Boolean) As Boolean
        ''' <summary>
        ''' MyriadConnectionBase's default ShutdownAsync calls this with StationClosed, so
        ''' implementations see station closing as a release reason.
        ''' </summary>
        Function ReleaseConnectionAsync(reason As OnAirControl.ReleaseReasonEnum) As Task
        Function ShutdownAsync() As Task
        Function SendCurrentShowInfoAsync() As Task(Of Boolean)
        Function SendCurrentAndNextLogItemsAsync() As Task
        Function SendSocialMessageAsync(destinations As String, message As String, source As SendSocialMessageSourceEnum) As Task(Of Boolean)
    End Interface

    ''' <summary>Where a social media message comes from.</summary>
    Public Enum SendSocialMessageSourceEnum
        None
    End Enum
End Namespace
