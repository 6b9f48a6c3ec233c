Imports NAudio.CoreAudioApi
Imports NAudio.Wave

Namespace GaldeLio.Smx6
    ''' <summary>An audio output device: its endpoint id (uid), name and wave device number.</summary>
    Public Class SmxDeviceInfo
        Public Property Uid As String
        Public Property Name As String
        Public Property WaveDeviceId As Integer
    End Class

    ''' <summary>The machine's audio output devices, read once from Windows (none where it has no audio API).</summary>
    Public NotInheritable Class SmxDeviceEnumerator
        Private Shared _RenderDevices As List(Of SmxDeviceInfo)

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property RenderDevices As List(Of SmxDeviceInfo)
            Get
                If _RenderDevices Is Nothing Then _RenderDevices = ReadRenderDevices()
                Return _RenderDevices
            End Get
        End Property

        ''' <summary>Each wave output device, with the endpoint whose name it begins (wave names are cut to 31 characters).</summary>
        Private Shared Function ReadRenderDevices() As List(Of SmxDeviceInfo)
            Dim devices As New List(Of SmxDeviceInfo)
            Try
                Dim endpoints = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList
                For waveId = 0 To WaveInterop.waveOutGetNumDevs() - 1
                    Dim caps As WaveOutCapabilities
                    WaveInterop.waveOutGetDevCaps(New IntPtr(waveId), caps, Runtime.InteropServices.Marshal.SizeOf(GetType(WaveOutCapabilities)))
                    Dim waveName = caps.ProductName
                    Dim endpoint = endpoints.FirstOrDefault(Function(e) e.FriendlyName.StartsWith(waveName, StringComparison.OrdinalIgnoreCase))
                    devices.Add(New SmxDeviceInfo With {.WaveDeviceId = waveId, .Name = waveName, .Uid = endpoint?.ID})
                Next
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is TypeInitializationException OrElse TypeOf ex Is Runtime.InteropServices.COMException OrElse TypeOf ex Is EntryPointNotFoundException
            End Try
            Return devices
        End Function
    End Class
End Namespace
