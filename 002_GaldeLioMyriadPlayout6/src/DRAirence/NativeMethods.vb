' Declares the platform-invoke calls into airence.dll: opening and closing it, setting LEDs steady
' or blinking, reading control signals, registering change callbacks, and querying versions,
' logging and the last error. Every import uses the Cdecl convention. Functions that return a C
' string are imported privately and wrapped by public methods, which copy the text into a managed
' string or return Nothing for a null pointer. The enums supply the numbers passed across for
' colours, blink speeds and control ids.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace DRAirence
''' <summary>
''' Skips the runtime's permission stack walk for unmanaged code on each call, which lowers the cost
''' of every native call made through this class.
''' </summary>
<SuppressUnmanagedCodeSecurity()>
Public Class NativeMethods

    Private Const _myModuleName As String = "airence.dll"

    ''' <summary>
    ''' Integer results are passed back unchanged, and this class does not interpret them, so
    ''' callers decide what counts as failure.
    ''' </summary>
    <DllImport(_myModuleName, EntryPoint:="airenceOpen", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function Open() As Integer
    End Function

    <DllImport(_myModuleName, EntryPoint:="airenceClose", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function Close() As Integer
    End Function

    <DllImport(_myModuleName, EntryPoint:="airenceSetLed", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetLed(lednr As Integer, ByVal [color] As colors_t) As Integer
    End Function

    <DllImport(_myModuleName, EntryPoint:="airenceSetLedBlink", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetLedBlink(lednr As Integer, [on] As colors_t, [off] As colors_t, speed As blink_speed_t) As Integer
    End Function

    ''' <summary>
    ''' The native side fills in state through the reference. By default, a Boolean is marshalled as
    ''' a 4-byte Win32 BOOL.
    ''' </summary>
    <DllImport(_myModuleName, EntryPoint:="airenceGetControlSignal", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetControlSignal(controlsignal As Integer, ByRef state As Boolean) As Integer
    End Function

    <DllImport(_myModuleName, EntryPoint:="airenceGetLibraryVersion", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function _GetLibraryVersion(<[In](), Out()> ByRef major As Integer, <[In](), Out()> ByRef minor As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' major and minor are written through the references. The returned pointer is only read, never
    ''' freed, and PtrToStringAnsi copies its text into a new managed string. A null pointer gives
    ''' Nothing rather than an empty string.
    ''' </summary>
    Public Shared Function GetLibraryVersion(<[In](), Out()> ByRef major As Integer, <[In](), Out()> ByRef minor As Integer) As String
        Dim resultString As String = Nothing

        Dim strPointer As IntPtr = _GetLibraryVersion(major, minor)
        If strPointer <> IntPtr.Zero Then
            resultString = Marshal.PtrToStringAnsi(strPointer)
        End If

        Return resultString
    End Function

    <DllImport(_myModuleName, EntryPoint:="airenceGetFirmwareVersion", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function _GetFirmwareVersion(<[In](), Out()> ByRef major As Integer, <[In](), Out()> ByRef minor As Integer) As IntPtr
    End Function

    Public Shared Function GetFirmwareVersion(<[In](), Out()> ByRef major As Integer, <[In](), Out()> ByRef minor As Integer) As String
        Dim resultString As String = Nothing

        Dim strPointer As IntPtr = _GetFirmwareVersion(major, minor)
        If strPointer <> IntPtr.Zero Then
            resultString = Marshal.PtrToStringAnsi(strPointer)
        End If

        Return resultString
    End Function

    ''' <summary>
    ''' The marshaller does not keep the delegate alive. The caller must hold a reference to it for
    ''' as long as the callback stays registered, or the garbage collector may reclaim it while
    ''' native code still calls it.
    ''' </summary>
    <DllImport(_myModuleName, EntryPoint:="airenceSetControlSignalChangeCB", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetControlSignalChangeCB(callback As CSC_CBDelegate, data As Object) As Integer
    End Function
    <DllImport(_myModuleName, EntryPoint:="airenceClearControlSignalChangeCB", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub ClearControlSignalChangeCB()
    End Sub

    <DllImport(_myModuleName, EntryPoint:="airenceSetEncoderChangeCB", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetEncoderChangeCB(callback As EC_CBDelegate, data As Object) As Integer
    End Function
    <DllImport(_myModuleName, EntryPoint:="airenceClearEncoderChangeCB", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub ClearEncoderChangeCB()
    End Sub

    <DllImport(_myModuleName, EntryPoint:="airenceEnableLogging", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function _EnableLogging(state As Boolean) As IntPtr
    End Function

    Public Shared Function EnableLogging(state As Boolean) As String
        Dim resultString As String = Nothing

        Dim strPointer As IntPtr = _EnableLogging(state)
        If strPointer <> IntPtr.Zero Then
            resultString = Marshal.PtrToStringAnsi(strPointer)
        End If

        Return resultString
    End Function

    <DllImport(_myModuleName, EntryPoint:="airenceGetLastError", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function _GetLastError() As IntPtr
    End Function

    ''' <summary>
    ''' CharSet has no effect on this import because it has no string parameters and the result
    ''' comes back as an IntPtr, which is then read as ANSI text.
    ''' </summary>
    Public Shared Function GetLastError() As String
        Dim resultString As String = Nothing

        Dim strPointer As IntPtr = _GetLastError()
        If strPointer <> IntPtr.Zero Then
            resultString = Marshal.PtrToStringAnsi(strPointer)
        End If

        Return resultString
    End Function

    <DllImport(_myModuleName, EntryPoint:="airenceSetReadMode", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub SetReadMode(readmode As Integer)
    End Sub

    <DllImport(_myModuleName, EntryPoint:="airenceGetRawControlData", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetRawControlData(<Out> ByRef data As Byte) As Integer
    End Function

    ''' <summary>
    ''' Cdecl matches the imports, so the native caller and the delegate agree on who cleans up the
    ''' stack.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Sub CSC_CBDelegate(controlsignal As Integer, state As Boolean, data As Object)

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Sub EC_CBDelegate(direction As Integer, abs_value As Byte, data As Object)

    ''' <summary>
    ''' Members take the default numbering, NONE = 0 through YELLOW = 3, and these are the numbers
    ''' SetLed and SetLedBlink send.
    ''' </summary>
    Public Enum colors_t
        NONE
        RED
        GREEN
        YELLOW
    End Enum

    Public Enum blink_speed_t
        SLOW
        NORMAL
        FAST
    End Enum

    ''' <summary>
    ''' LED_ALL is &amp;HFF (255), outside the 1–38 range of single controls. Channel controls come
    ''' in groups of three starting at 27: channel n's fader start is 27 + 3*(n-1). For channel 3
    ''' that gives 33, with On at 34 and Cue at 35.
    ''' </summary>
    Public Enum ControlEnum As Integer
        LED_ALL = &HFF
        SW_LED_1 = 1
        SW_LED_2 = 2
        SW_LED_3 = 3
        SW_LED_4 = 4
        SW_LED_5 = 5
        SW_LED_6 = 6
        SW_LED_7 = 7
        SW_LED_8 = 8
        SW_LED_9 = 9
        SW_LED_10 = 10
        SW_LED_11 = 11
        SW_LED_12 = 12
        SW_LED_13 = 13
        SW_LED_14 = 14
        SW_LED_15 = 15
        SW_LED_16 = 16
        SW_LED_17 = 17
        SW_LED_18 = 18
        SW_LED_19 = 19
        SW_LED_20 = 20
        SW_LED_21 = 21
        SW_LED_22 = 22
        SW_LED_23 = 23
        SW_LED_24 = 24
        SW_ENCODER = 25
        SW_NONSTOP = 26
        SW_USB1_FADERSTART = 27
        SW_USB1_ON = 28
        SW_USB1_CUE = 29
        SW_USB2_FADERSTART = 30
        SW_USB2_ON = 31
        SW_USB2_CUE = 32
        SW_USB3_FADERSTART = 33
        SW_USB3_ON = 34
        SW_USB3_CUE = 35
        SW_USB4_FADERSTART = 36
        SW_USB4_ON = 37
        SW_USB4_CUE = 38
    End Enum

End Class
End Namespace
