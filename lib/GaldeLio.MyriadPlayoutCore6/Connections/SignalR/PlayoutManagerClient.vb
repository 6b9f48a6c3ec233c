Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6.Connections
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports Microsoft.AspNet.SignalR.Client

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR
    ''' <summary>
    ''' A connection to another playout program's PlayoutManager hub, on the station that shares a
    ''' split external reference: as one of its split players, which the split actions reach, or as
    ''' its split controller, which performs them.
    ''' </summary>
    Public Class PlayoutManagerClient
        Inherits RemoteClientConnectionBase

        Public Event SplitGroupActionReceived(sender As PlayoutManagerClient, e As SplitGroupActionEventArgs)
        Public Event SplitBreakActionReceived(sender As PlayoutManagerClient, e As SplitBreakActionEventArgs)

        Private ReadOnly _ApplicationType As ClientApplicationTypeEnum

        Sub New(applicationType As ClientApplicationTypeEnum, softwareType As LocationInfo.SoftwareTypeEnum)
            _ApplicationType = applicationType
            Me.SoftwareType = softwareType
        End Sub

        Public ReadOnly Property SoftwareType As LocationInfo.SoftwareTypeEnum

        Protected Overrides Sub RegisterCallbacks(proxy As IHubProxy)
            proxy.On(Of SplitGroupActionEventArgs)("SplitGroupActionByCallback", Sub(e) RaiseEvent SplitGroupActionReceived(Me, e))
            proxy.On(Of SplitBreakActionEventArgs)("SplitBreakActionByCallback", Sub(e) RaiseEvent SplitBreakActionReceived(Me, e))
        End Sub

        ''' <summary>
        ''' The playout service on the computer the address names: port 9180 unless the address gives
        ''' one, and the profile after a "/" as the suffix of the service's path.
        ''' </summary>
        Public Shared Function GetServiceUrl(address As String) As String
            Dim parts = If(address, "").Trim.Split({"/"c}, 2)
            Dim host = If(parts(0).Contains(":"), parts(0), $"{parts(0)}:9180")
            Return $"http://{host}/{SharedFn.GetPlayoutServiceBasePath(If(parts.Length > 1, parts(1), ""))}/"
        End Function

        ''' <summary>Connects, signs in and selects the station with the split external reference; False at the first step that fails.</summary>
        Private Async Function ConnectToStationAsync(address As String, externalReference As String, silentMode As Boolean) As Task(Of Boolean)
            Try
                If Not Await ConnectAsync(address, GetServiceUrl(address), "PlayoutManager") Then Return False
                If Not (Await HubProxy.Invoke(Of BooleanResult)("AuthenticateWithApplicationType", Environment.UserName, "", _ApplicationType)).Result Then Return False
                Return (Await HubProxy.Invoke(Of BooleanResult)("StationSelectBySplitExternalReference", externalReference)).Result
            Catch ex As Exception
                ReportError($"connecting to the split master on '{address}'", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>Registers this program as a split player of the master's station.</summary>
        Public Async Function ConnectBySplitExternalReferenceAsync(address As String, externalReference As String, silentMode As Boolean) As Task(Of Boolean)
            If Not Await ConnectToStationAsync(address, externalReference, silentMode) Then Return False
            Return Await InvokeAsync("SplitsRegisterAsSlave", New ISplitManager.SplitsRegisterInformation)
        End Function

        ''' <summary>Registers this program as the split controller of the master's station.</summary>
        Public Async Function ConnectAsSplitControllerAsync(address As String, externalReference As String, silentMode As Boolean) As Task(Of Boolean)
            If Not Await ConnectToStationAsync(address, externalReference, silentMode) Then Return False
            Return Await InvokeAsync("SplitsRegisterAsController", New ISplitManager.SplitsRegisterInformation)
        End Function

        Public Function SendSplitStatusAsync(status As SplitStatus) As Task(Of Boolean)
            Return InvokeAsync("SplitsSetSplitStatus", status)
        End Function

        Public Function PerformSplitGroupActionAsync(e As SplitGroupActionEventArgs) As Task(Of Boolean)
            Return InvokeAsync("SplitsPerformSplitGroupAction", e)
        End Function

        Public Function PerformSplitBreakActionAsync(e As SplitBreakActionEventArgs) As Task(Of Boolean)
            Return InvokeAsync("SplitsPerformSplitBreakAction", e)
        End Function

        ''' <summary>Calls the hub; False while not connected, or when the call fails.</summary>
        Private Async Function InvokeAsync(method As String, argument As Object) As Task(Of Boolean)
            If Not IsConnected Then Return False
            Try
                Return (Await HubProxy.Invoke(Of BooleanResult)(method, argument)).Result
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
