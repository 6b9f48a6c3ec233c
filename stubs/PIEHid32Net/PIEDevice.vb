' Stand-in for P.I. Engineering's PIEHid32Net: the X-keys (vendor 0x05F3) HID devices found by
' HidSharp; input reports go to the data handler, WriteData sends output reports.
Imports HidSharp

Namespace PIEHid32Net
    Public Interface PIEDataHandler
        Sub HandlePIEHidData(data() As Byte, sourceDevice As PIEDevice, [error] As Integer)
    End Interface

    Public Interface PIEErrorHandler
        Sub HandlePIEHidError(sourceDevices As PIEDevice, [error] As Integer)
    End Interface

    Public Class PIEDevice
        Private Const VendorId As Integer = &H5F3
        ''' <summary>The code WriteData gives when the device is not open.</summary>
        Private Const NotOpen As Integer = 405

        Private ReadOnly _Device As HidDevice
        Private _Stream As HidStream
        Private _DataHandler As PIEDataHandler
        Private _ErrorHandler As PIEErrorHandler
        Private _LastReport As Byte()

        Public Property suppressDuplicateReports As Boolean
        Public Property callNever As Boolean

        Private Sub New(device As HidDevice)
            _Device = device
            Pid = device.ProductID
            WriteLength = device.GetMaxOutputReportLength
            ReadLength = device.GetMaxInputReportLength
            Try
                HidUsagePage = CInt(device.GetReportDescriptor.DeviceItems.First.Usages.GetAllValues.First >> 16)
                ProductString = device.GetProductName
            Catch ex As Exception
                ProductString = ""
            End Try
        End Sub

        Public ReadOnly Property Pid As Integer
        Public ReadOnly Property HidUsagePage As Integer
        Public ReadOnly Property WriteLength As Integer
        Public ReadOnly Property ReadLength As Integer
        Public ReadOnly Property ProductString As String

        ''' <summary>The X-keys devices attached; none where HID can't be reached.</summary>
        Public Shared Function EnumeratePIE() As PIEDevice()
            Try
                Return DeviceList.Local.GetHidDevices(VendorId).Select(Function(d) New PIEDevice(d)).ToArray
            Catch ex As Exception
                Return {}
            End Try
        End Function

        ''' <summary>Opens the device: 0 when open, else an error code.</summary>
        Public Function SetupInterface() As Integer
            Dim stream As HidStream = Nothing
            If Not _Device.TryOpen(stream) Then Return 207
            stream.ReadTimeout = Threading.Timeout.Infinite
            _Stream = stream
            Return 0
        End Function

        Public Sub SetDataCallback(handler As PIEDataHandler)
            _DataHandler = handler
            Dim reading = Threading.Tasks.Task.Run(AddressOf ReadReports)
        End Sub

        Public Sub SetErrorCallback(handler As PIEErrorHandler)
            _ErrorHandler = handler
        End Sub

        Private Sub ReadReports()
            Dim buffer(Math.Max(ReadLength, 1) - 1) As Byte
            Try
                Do While _Stream IsNot Nothing
                    Dim count = _Stream.Read(buffer, 0, buffer.Length)
                    Dim report = buffer.Take(count).ToArray
                    If suppressDuplicateReports AndAlso _LastReport IsNot Nothing AndAlso report.SequenceEqual(_LastReport) Then Continue Do
                    _LastReport = report
                    If Not callNever Then _DataHandler?.HandlePIEHidData(report, Me, 0)
                Loop
            Catch ex As Exception
                If _Stream IsNot Nothing Then _ErrorHandler?.HandlePIEHidError(Me, 307)
            End Try
        End Sub

        ''' <summary>Sends an output report: 0 when sent, else an error code.</summary>
        Public Function WriteData(buffer() As Byte) As Integer
            Dim stream = _Stream
            If stream Is Nothing Then Return NotOpen
            Try
                stream.Write(buffer)
                Return 0
            Catch ex As Exception
                Return 406
            End Try
        End Function

        Public Sub CloseInterface()
            Dim stream = _Stream
            _Stream = Nothing
            stream?.Dispose()
        End Sub
    End Class
End Namespace
