' Exposes HTTP endpoints that read, set and pulse a numbered line on one of the hardware devices
' held by the application's hardware manager. Each action checks that a hardware manager exists
' and that the device index is in range. It then awaits the device's server connection with the
' device reference and line number, and wraps the outcome in a result object. Request counts are
' recorded under "RESTCount" through one shared controller instance, because only that instance
' owns a metrics watcher.
Imports System.Web.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Connections
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Connections

Namespace Connections.Api

    Public Class HardwareController
        Inherits ApiController

#Region "Shared Objects, Properties and Methods"

        ''' <summary>
        ''' This is an instance field, not a Shared one. Only the Boolean constructor called with
        ''' True sets it, so it stays Nothing on instances built with the parameterless constructor,
        ''' and actions reach it through SharedInstance.
        ''' </summary>
        Friend SharedMetrics As ObjectWatcher
        ''' <summary>
        ''' Created once with isSharedInstance True so that its SharedMetrics is populated; every
        ''' action increments counters here rather than on Me.
        ''' </summary>
        Private Shared ReadOnly SharedInstance As New HardwareController(True)

#End Region

#Region "Constructors and Destructor"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Passing True attaches an ObjectWatcher to this instance; passing False leaves it like
        ''' the parameterless constructor.
        ''' </summary>
        Public Sub New(ByVal isSharedInstance As Boolean)
            MyBase.New()

            If isSharedInstance Then
                SharedMetrics = New ObjectWatcher(Me, True, True)
            End If
        End Sub


#End Region 'Constructors and Destructor

#Region "Private Base Calls"

#End Region 'Private Base Calls

#Region "Public Methods"


        ''' <summary>
        ''' Holds the body of ReadLine. Failures do not throw here: a missing manager or an
        ''' out-of-range index returns Unknown with a localized message. The line number is passed
        ''' on unchecked.
        ''' </summary>
        Private Async Function HardwareReadLineInternalAsync(ByVal deviceIndex As Integer, ByVal lineNumber As Integer) As Task(Of EnumResult(Of HardwareLineStateEnum))
            DebugExt.EnterMethod($"deviceIndex: {deviceIndex}, lineNumber: {lineNumber}")
            If My.Application.HardwareManager Is Nothing Then
                DebugExt.ExitMethod("No hardware manager")
                Return New EnumResult(Of HardwareLineStateEnum)(HardwareLineStateEnum.Unknown, My.Resources.PlayoutStringResources.NoHardwareManagerText)
            End If

            Dim hardwareManager = My.Application.HardwareManager
            ' Valid indexes run from 0 to Count - 1, so with three connections both 3 and -1 are
            ' rejected.
            If (deviceIndex < 0) Or (deviceIndex >= hardwareManager.DeviceConnections.Count) Then
                DebugExt.ExitMethod("invalid deviceIndex")
                Return New EnumResult(Of HardwareLineStateEnum)(HardwareLineStateEnum.Unknown, String.Format(My.Resources.PlayoutStringResources.NotValidHardwareDeviceindexText, deviceIndex))
            End If

            Dim deviceConnection = hardwareManager.DeviceConnections(deviceIndex)

            Dim result = Await deviceConnection.ServerConnection.GetLineStateAsync(deviceConnection.DeviceReference, lineNumber)
            DebugExt.ExitMethod($"result: {result}")
            Return New EnumResult(Of HardwareLineStateEnum)(result)
        End Function

        ''' <summary>
        ''' This is the only read-only action, so the API key needs no write permission, unlike
        ''' WriteLine and PulseLine.
        ''' </summary>
        <HttpGet()>
        <Authorize()>
        <AuthorizeByApiKey(NeedsWritePermission:=False)>
        Public Async Function [ReadLine](ByVal deviceIndex As Integer, ByVal lineNumber As Integer) As Task(Of EnumResult(Of HardwareLineStateEnum))
            ' The counter is incremented before the internal call, so rejected requests are
            ' counted too.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf(ReadLine))
            Return Await HardwareReadLineInternalAsync(deviceIndex, lineNumber)
        End Function

        <HttpPost()>
        <Authorize()>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function [WriteLine](ByVal deviceIndex As Integer, ByVal lineNumber As Integer, ByVal lineState As HardwareLineStateEnum) As Task(Of BooleanResult)
            DebugExt.EnterMethod($"deviceIndex: {deviceIndex}, lineNumber: {lineNumber}, lineState:{lineState.ToString}")
            ' As in PulseLine, the counter is incremented before the manager and index checks, so
            ' rejected calls still count.
            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf([WriteLine]))
            If My.Application.HardwareManager Is Nothing Then
                DebugExt.ExitMethod("No hardware manager")
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoHardwareManagerText)
            End If

            Dim hardwareManager = My.Application.HardwareManager
            If (deviceIndex < 0) Or (deviceIndex >= hardwareManager.DeviceConnections.Count) Then
                DebugExt.ExitMethod("invalid deviceIndex")
                Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.NotValidHardwareDeviceindexText, deviceIndex))
            End If

            Dim deviceConnection = hardwareManager.DeviceConnections(deviceIndex)

            ' Passes a fixed one-second TimeSpan along with the requested state.
            Dim result = Await deviceConnection.ServerConnection.SetHardwareLineAsync(deviceConnection.DeviceReference, lineNumber, lineState, TimeSpan.FromSeconds(1))
            DebugExt.ExitMethod($"result: {result}")
            ' The result is True only when the return code is Success; any other code yields False
            ' without a message.
            Return New BooleanResult(result = HardwareReturnCodeEnum.Success)
        End Function

        <HttpPost()>
        <Authorize()>
        <AuthorizeByApiKey(NeedsWritePermission:=True)>
        Public Async Function [PulseLine](ByVal deviceIndex As Integer, ByVal lineNumber As Integer, ByVal pulseDurationSeconds As Single) As Task(Of BooleanResult)
            DebugExt.EnterMethod($"deviceIndex: {deviceIndex}, lineNumber: {lineNumber}, pulseDurationSeconds:{pulseDurationSeconds.ToString}")

            ' Zero or negative durations become 0.001 seconds, so -2 ends up as
            ' TimeSpan.FromSeconds(0.001), one millisecond.
            If pulseDurationSeconds <= 0 Then
                pulseDurationSeconds = 0.001F
            End If

            SharedInstance.SharedMetrics.IncrementCounterValue("RESTCount", NameOf(PulseLine))
            If My.Application.HardwareManager Is Nothing Then
                DebugExt.ExitMethod("No hardware manager")
                Return New BooleanResult(False, My.Resources.PlayoutStringResources.NoHardwareManagerText)
            End If

            Dim hardwareManager = My.Application.HardwareManager
            If (deviceIndex < 0) Or (deviceIndex >= hardwareManager.DeviceConnections.Count) Then
                DebugExt.ExitMethod("invalid deviceIndex")
                Return New BooleanResult(False, String.Format(My.Resources.PlayoutStringResources.NotValidHardwareDeviceindexText, deviceIndex))
            End If

            Dim deviceConnection = hardwareManager.DeviceConnections(deviceIndex)

            ' A pulse always sets the line Active and passes the caller's duration as the
            ' TimeSpan, where WriteLine passes a fixed second.
            Dim result = Await deviceConnection.ServerConnection.SetHardwareLineAsync(deviceConnection.DeviceReference, lineNumber, HardwareLineStateEnum.Active, TimeSpan.FromSeconds(pulseDurationSeconds))
            DebugExt.ExitMethod($"result: {result}")
            Return New BooleanResult(result = HardwareReturnCodeEnum.Success)
        End Function

#End Region 'Public Methods

#Region "Private Methods"

#End Region 'Private Methods

    End Class

End Namespace
