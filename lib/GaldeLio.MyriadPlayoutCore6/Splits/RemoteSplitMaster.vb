Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.SignalR

Namespace GaldeLio.MyriadPlayoutCore6.Splits
    ''' <summary>
    ''' The split master of this station in another program (the settings' master computer): the
    ''' split actions given to it are performed there, as that station's split controller.
    ''' </summary>
    Public Class RemoteSplitMaster
        Inherits SplitPlayerBase

        Private ReadOnly _Database As MyriadDatabase
        Private ReadOnly _Connection As New PlayoutManagerClient(ClientApplicationTypeEnum.AudioPlayout, LocationInfo.SoftwareTypeEnum.Playout)

        Sub New(database As MyriadDatabase, stationId As Integer, attributesStationId As Integer, settings As StationSettings.SplitSettingsClass)
            MyBase.New(stationId)
            _Database = database
            Me.AttributesStationId = attributesStationId
            Me.Settings = settings
        End Sub

        Public ReadOnly Property AttributesStationId As Integer
        Public ReadOnly Property Settings As StationSettings.SplitSettingsClass

        ''' <summary>Connects as the master station's split controller where not yet connected.</summary>
        Private Async Function EnsureConnectedAsync() As Task(Of Boolean)
            If _Connection.IsConnected Then Return True
            Return Await _Connection.ConnectAsSplitControllerAsync(Settings.MasterComputerAddress, Settings.ExternalReference, True)
        End Function

        ''' <summary>Closes the connection to the split master.</summary>
        Public Function DisconnectAsync() As Task
            Return _Connection.DisconnectAsync()
        End Function

        Public Overrides Async Sub PerformSplitGroupAction(e As SplitGroupActionEventArgs)
            If Await EnsureConnectedAsync() Then Await _Connection.PerformSplitGroupActionAsync(e)
        End Sub

        Public Overrides Async Sub PerformSplitBreakAction(e As SplitBreakActionEventArgs)
            If Await EnsureConnectedAsync() Then Await _Connection.PerformSplitBreakActionAsync(e)
        End Sub
    End Class
End Namespace
