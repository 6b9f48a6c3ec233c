' Declares the managed side of calls into airlite.dll: enums and sequential-layout classes whose
' fields must match the native layouts in order and size, a Cdecl callback delegate, and the
' imported functions. A session starts with Open, whose returned IntPtr handle is the first
' argument of every other import except the version query. RegisterCallback hands the library an
' AIRLITE_CB that receives a CALLBACKDATA holding a CallbackID, a CallbackType and a raw Data
' pointer. The delegate passed to RegisterCallback must stay referenced from managed code until
' UnregisterCallback, because the native side keeps only a function pointer that the garbage
' collector does not track. GetLastError and GetVersion wrap private imports that return pointers
' to ANSI text and copy that text into managed strings.
Imports System
Imports System.Security
Imports System.Runtime.InteropServices

Namespace DRAirLite
    ''' <summary>
    ''' SuppressUnmanagedCodeSecurity removes the runtime permission stack walk from the imports
    ''' declared in this class, so each call goes to the native code without that check.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()> _
    Public NotInheritable Class NativeMethods
#Region "Data"

        Private Const _myModuleName As String = "airlite.dll"


        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class CALLBACKDATA
            ' Callback

            ' ID

            Public ID As CallbackID

            ' Type

            Public [Type] As CallbackType

            ' Data

            Public Data As IntPtr

        End Class

        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class VERSION
            ' Major

            Public major As Integer

            ' Minor

            Public minor As Integer

            ' Build

            Public build As Integer

            ' Revision

            Public revision As Integer

        End Class

        ' Callback delegate
        <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
        Public Delegate Sub AIRLITE_CB(ByVal cbd As CALLBACKDATA, ByVal user As IntPtr)


        ' Enums

        ' Callback Type
        Public Enum CallbackType

            ''' <summary>
            ''' REPLY is 0 and EVENT is 1. RESPONSE is an alias holding the same 0 as REPLY, so
            ''' comparing against either name gives the same result, and ToString of 0 can show
            ''' either name.
            ''' </summary>
            REPLY


            [EVENT]
            RESPONSE = REPLY

        End Enum


        ' Action ID
        Public Enum ActionID

            ''' <summary>
            ''' Values are 0, 1 and 2 in declaration order. Every Remote import except
            ''' RemoteCueReset takes one of these as its action argument.
            ''' </summary>
            DEACTIVATE


            ACTIVATE


            TOGGLE

        End Enum

        ' Callback ID

        Public Enum CallbackID
            ''' <summary>
            ''' Members fall into numeric blocks with explicit starts: controls from 32 (CTRL_LED
            ''' 32, CTRL_LED_BLINK 33, CTRL_SWITCH 34), configuration from 64 to 77, states from 96
            ''' to 112, and METERING at 128. A member without an explicit value takes the previous
            ''' value plus one, so inserting a member inside a block shifts every later member of
            ''' that block.
            ''' </summary>
            FIRMWARE = 0


            CTRL_LED = 32


            CTRL_LED_BLINK


            CTRL_SWITCH

            'Config Ids

            CONFIG_AUTO_ON = 64


            CONFIG_CUE_RESET


            CONFIG_ON_AIR


            CONFIG_CRM_MUTE


            CONFIG_CRM_AUTO_CUE_RESET


            CONFIG_STUDIO_REMOTE


            CONFIG_CUE_INTERLOCK


            CONFIG_GPO


            CONFIG_CUE


            CONFIG_ON


            CONFIG_FADER_RESERVE


            CONFIG_SILENCE_DETECTION


            CONFIG_PHANTOM


            CONFIG_MIC_AT_LINE

            'State IDs

            STATE_ON = 96


            STATE_CUE


            STATE_FADER


            STATE_AUTO_CUE


            STATE_SRC_SEL


            STATE_NON_STOP


            STATE_MIC_ON


            STATE_GPO


            STATE_ON_AIR


            STATE_SILENCE_DETECTION


            STATE_MODULE


            STATE_CRM_MUTE


            STATE_TRACK


            STATE_COMM


            STATE_COUGH


            STATE_VT


            ''' <summary>
            ''' STATE_PHONE_RINGING closes the state block at 112 and has no counterpart in
            ''' RequestID.
            ''' </summary>
            STATE_PHONE_RINGING

            ' Metering data
            METERING = 128

        End Enum
        ' Request ID

        Public Enum RequestID
            ''' <summary>
            ''' Configuration and state requests reuse the numbers of the CallbackID members with
            ''' the same base name. For example, STATE_CUE_REQ is 97 like CallbackID.STATE_CUE, and
            ''' CONFIG_MIC_AT_LINE_REQ is 77 like CallbackID.CONFIG_MIC_AT_LINE. FIRMWARE_REQ and
            ''' FIRMWARE are both 0.
            ''' </summary>
            FIRMWARE_REQ = 0


            ''' <summary>
            ''' CTRL_SWITCH_REQ is 32 while CallbackID.CTRL_SWITCH is 34, so in the control block
            ''' the request number and the callback number of the same name differ, unlike in the
            ''' config and state blocks.
            ''' </summary>
            CTRL_SWITCH_REQ = 32


            'Config Ids

            CONFIG_AUTO_ON_REQ = 64


            CONFIG_CUE_RESET_REQ


            CONFIG_ON_AIR_REQ


            CONFIG_CRM_MUTE_REQ


            CONFIG_CRM_AUTO_CUE_RESET_REQ


            CONFIG_STUDIO_REMOTE_REQ


            CONFIG_CUE_INTERLOCK_REQ


            CONFIG_GPO_REQ


            CONFIG_CUE_REQ


            CONFIG_ON_REQ


            CONFIG_FADER_RESERVE_REQ


            CONFIG_SILENCE_DETECTION_REQ


            CONFIG_PHANTOM_REQ


            CONFIG_MIC_AT_LINE_REQ

            'State IDs

            STATE_ON_REQ = 96


            STATE_CUE_REQ


            STATE_FADER_REQ


            STATE_AUTO_CUE_REQ


            STATE_SRC_SEL_REQ


            STATE_NON_STOP_REQ


            STATE_MIC_ON_REQ


            STATE_GPO_REQ


            STATE_ON_AIR_REQ


            STATE_SILENCE_DETECTION_REQ


            STATE_MODULE_REQ


            STATE_CRM_MUTE_REQ


            STATE_TRACK_REQ


            STATE_COMM_REQ


            STATE_COUGH_REQ


            STATE_VT_REQ

        End Enum
        ' Color ID

        Public Enum ColorID
            ''' <summary>
            ''' LED_OFF is 0, LED_RED is 1 and LED_GREEN is 2. LED_GREEN_BLINK is an alias that
            ''' passes the same 2 to CtrlLED or CtrlLEDBlink.
            ''' </summary>
            LED_OFF


            LED_RED


            LED_GREEN
            LED_GREEN_BLINK = LED_GREEN

        End Enum
        ' Ctrl ID

        Public Enum CtrlID
            ''' <summary>
            ''' Sixteen controls in two rows. CTRL_1A to CTRL_8A are 0 to 7 and CTRL_1B to CTRL_8B
            ''' are 8 to 15, so CTRL_nB equals CTRL_nA plus 8. CTRL_ALL jumps to 255.
            ''' </summary>
            CTRL_1A


            CTRL_2A


            CTRL_3A


            CTRL_4A


            CTRL_5A


            CTRL_6A


            CTRL_7A


            CTRL_8A


            CTRL_1B


            CTRL_2B


            CTRL_3B


            CTRL_4B


            CTRL_5B


            CTRL_6B


            CTRL_7B


            CTRL_8B


            CTRL_ALL = 255

        End Enum
        ' Blink Id
        Public Enum BlinkID
            ''' <summary>
            ''' Speeds are 0, 1 and 2, passed as the last argument of CtrlLEDBlink.
            ''' </summary>
            CTRL_SLOW


            CTRL_NORMAL


            CTRL_FAST

        End Enum


        ' Module ID

        Public Enum ModuleID

            ''' <summary>
            ''' MODULE_1 to MODULE_8 are 0 to 7, and MODULE_ALL is 255. These are the module
            ''' arguments of RemoteOn, RemoteCue, RemoteComm, RemoteCough, RemoteVT and TrackState.
            ''' </summary>
            MODULE_1


            MODULE_2


            MODULE_3


            MODULE_4


            MODULE_5


            MODULE_6


            MODULE_7


            MODULE_8


            MODULE_ALL = 255

        End Enum
        ' Silence Detection ID

        Public Enum SilenceStateID
            ''' <summary>
            ''' IDLE is 0 and ALARM is 1. This is the type of STATE_SILENCE_DETECTION.State.
            ''' </summary>
            IDLE


            ALARM

        End Enum
        ' Track ID

        Public Enum TrackID
            ''' <summary>
            ''' TRACK_STOPPED is 0, TRACK_PLAYING is 1 and TRACK_ENDING is 2. The same enum is the
            ''' state argument of TrackState and the element type of STATE_TRACK.Modules.
            ''' </summary>
            TRACK_STOPPED


            TRACK_PLAYING


            TRACK_ENDING

        End Enum
        ' context ID

        Public Enum CueID
            ''' <summary>
            ''' CUE_MOD_1 to CUE_MOD_8 are 0 to 7, the same numbers as MODULE_1 to MODULE_8. CUE_AUX
            ''' is explicitly 8, the value it would get anyway, followed by CUE_NON_STOP 9 and
            ''' CUE_AIR 10. CUE_ALL is 255, the same as MODULE_ALL.
            ''' </summary>
            CUE_MOD_1


            CUE_MOD_2


            CUE_MOD_3


            CUE_MOD_4


            CUE_MOD_5


            CUE_MOD_6


            CUE_MOD_7


            CUE_MOD_8


            CUE_AUX = 8


            CUE_NON_STOP


            CUE_AIR


            CUE_ALL = 255

        End Enum
        ' State ID

        Public Enum StateID

            ''' <summary>
            ''' INACTIVE is 0 and ACTIVE is 1. This is the element type of most state classes, and
            ''' each value marshals as a 4-byte integer because the enum's underlying type is
            ''' Integer.
            ''' </summary>
            INACTIVE


            ACTIVE

        End Enum
        ' Source Select

        Public Enum SrcSelID
            ''' <summary>
            ''' SRC_LINE is 0 and SRC_MIC_USB_VOIP is 1. This is the element type of
            ''' STATE_SRC_SEL.Modules.
            ''' </summary>
            SRC_LINE


            SRC_MIC_USB_VOIP

        End Enum

#End Region

#Region "Methods"

        ' Open
        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_open")> Public Shared Function Open(<[In](), MarshalAs(UnmanagedType.LPStr)> ByVal remotehost As String, ByVal udp_recv_port As UInt16, ByVal udp_send_port As UInt16) As IntPtr

        End Function
        ' Close
        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_close")> Public Shared Function Close(ByVal handle As IntPtr) As Integer

        End Function
        ' Register Callback
        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_register_callback")> Public Shared Function RegisterCallback(ByVal handle As IntPtr, ByVal callback As AIRLITE_CB, ByVal user As IntPtr) As Integer

        End Function
        ' Unregister Callback
        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_unregister_callback")> Public Shared Function UnregisterCallback(ByVal handle As IntPtr) As Integer

        End Function
        ''' <summary>
        ''' This import is private because it returns a raw pointer to ANSI text. GetLastError below
        ''' is the public wrapper that turns that pointer into a String.
        ''' </summary>
        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_get_last_error")> Private Shared Function _GetLastError(ByVal handle As IntPtr) As IntPtr

        End Function
        ''' <summary>
        ''' The VERSION argument is marked In and Out, so the marshaler copies the numbers the
        ''' library writes back into the managed object after the call. GetVersion handles the
        ''' returned pointer.
        ''' </summary>
        <DllImport("airlite.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_library_version")> Private Shared Function _GetVersion(<[In](), [Out]()> ByVal version As VERSION) As IntPtr

        End Function
        ' Request State

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_request")> Public Shared Function Request(ByVal handle As IntPtr, ByVal reqId As RequestID) As Integer

        End Function
        ' Control LED

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_ctrl_led")> Public Shared Function CtrlLED(ByVal handle As IntPtr, ByVal id As CtrlID, ByVal color As ColorID) As Integer

        End Function
        ' Control LED Blink

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_ctrl_led_blink")> Public Shared Function CtrlLEDBlink(ByVal handle As IntPtr, ByVal id As CtrlID, ByVal colorOn As ColorID, ByVal colorOff As ColorID, ByVal speed As BlinkID) As Integer

        End Function
        ' Remote On

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_remote_on")> Public Shared Function RemoteOn(ByVal handle As IntPtr, ByVal [module] As ModuleID, ByVal action As ActionID) As Integer

        End Function
        ' Remote Cue

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_remote_cue")> Public Shared Function RemoteCue(ByVal handle As IntPtr, ByVal [module] As ModuleID, ByVal action As ActionID) As Integer

        End Function
        ''' <summary>
        ''' This second RemoteCue overload binds to the same airlite_remote_cue entry point. Both
        ''' enums marshal as integers, so CueID.CUE_MOD_3 and ModuleID.MODULE_3 both pass 2. Only
        ''' CueID also reaches 8 to 10.
        ''' </summary>
        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_remote_cue")> Public Shared Function RemoteCue(ByVal handle As IntPtr, ByVal cue As CueID, ByVal action As ActionID) As Integer

        End Function
        ' Remote Cue Reset

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_remote_cue_reset")> Public Shared Function RemoteCueReset(ByVal handle As IntPtr) As Integer

        End Function
        ' Remote Auto cue announcer

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_remote_auto_cue_announcer")> Public Shared Function RemoteAutoCueAnnouncer(ByVal handle As IntPtr, ByVal action As ActionID) As Integer

        End Function
        ' Remote auto cue crm

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_remote_auto_cue_crm")> Public Shared Function RemoteAutoCueCRM(ByVal handle As IntPtr, ByVal action As ActionID) As Integer

        End Function
        ' Remote non stop

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_remote_non_stop")> Public Shared Function RemoteNonStop(ByVal handle As IntPtr, ByVal action As ActionID) As Integer

        End Function
        ' Remote Comm

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_remote_comm")> Public Shared Function RemoteComm(ByVal handle As IntPtr, ByVal [module] As ModuleID, ByVal action As ActionID) As Integer

        End Function
        ' Remote Cough

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_remote_cough")> Public Shared Function RemoteCough(ByVal handle As IntPtr, ByVal [module] As ModuleID, ByVal action As ActionID) As Integer

        End Function
        ' Remote VT

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_remote_vt")> Public Shared Function RemoteVT(ByVal handle As IntPtr, ByVal [module] As ModuleID, ByVal action As ActionID) As Integer

        End Function
        ' Track state

        <DllImport("airlite.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.Cdecl, entryPoint:="airlite_track_state")> Public Shared Function TrackState(ByVal handle As IntPtr, ByVal [module] As ModuleID, ByVal state As TrackID) As Integer

        End Function

        ''' <summary>
        ''' Returns Nothing when the library gives a null pointer. Otherwise PtrToStringAnsi copies
        ''' the text up to its terminating zero into a new String, so the result no longer reads the
        ''' native buffer after return.
        ''' </summary>
        Public Shared Function GetLastError(ByVal handle As IntPtr) As String
            Dim rc As IntPtr = _GetLastError(handle)
            If rc <> IntPtr.Zero Then
                Return Marshal.PtrToStringAnsi(rc)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' The caller supplies the VERSION object, which the native call fills in place. The return
        ''' value carries the version as text, or Nothing for a null pointer.
        ''' </summary>
        Public Shared Function GetVersion(ByVal version As VERSION) As String
            Dim rc As IntPtr = _GetVersion(version)
            If rc <> IntPtr.Zero Then
                Return Marshal.PtrToStringAnsi(rc)
            Else
                Return Nothing
            End If
        End Function

#End Region

#Region "Structs"

        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class FIRMWARE
            ' @brief The major version number
            ' Major

            Public major As Byte

            ' @brief The minor version number
            ' Minor

            Public minor As Byte

        End Class

        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class CTRL_SWITCH
            ''' <summary>
            ''' The whole payload is one 16-bit unsigned value, two bytes in total.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub

            ' States

            Public States As UInt16

        End Class

        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_ON
            ''' <summary>
            ''' The parameterless constructor lets the marshaler and Marshal.PtrToStructure create
            ''' an instance before filling its fields.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub



            ''' <summary>
            ''' ByValArray with SizeConst 8 lays the eight StateID values inline, 32 bytes in all.
            ''' The initializer New StateID(8 - 1) uses VB upper-bound syntax, so it also allocates
            ''' 8 elements and keeps the managed length equal to SizeConst.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Public Modules As StateID() = New StateID(8 - 1) {}

        End Class

        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_CUE
            ''' <summary>
            ''' Field order is the layout: eight module values, then Aux, NonStop and OnAir, for 11
            ''' integers or 44 bytes. Reordering or inserting a field shifts every later offset.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' Module
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Public Modules As StateID() = New StateID(8 - 1) {}


            ' Aux State

            Public Aux As StateID

            ' Non Stop State    

            Public NonStop As StateID


            Public OnAir As StateID

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_FADER
            ''' <summary>
            ''' Uses the same eight-slot inline StateID layout as STATE_ON, 32 bytes.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' Module

            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Public Modules As StateID() = New StateID(8 - 1) {}

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_AUTOCUE
            ''' <summary>
            ''' Holds two StateID values in order: AutoCueCRM at offset 0 and AutoCueAnnouncer at
            ''' offset 4.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub

            ' Auto cue crm

            Public AutoCueCRM As StateID

            ' Auto cue announcer

            Public AutoCueAnnouncer As StateID

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_SRC_SEL
            ''' <summary>
            ''' Uses the same eight-slot inline layout as STATE_ON, but each element is a SrcSelID.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' Module

            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Public Modules As SrcSelID() = New SrcSelID(8 - 1) {}

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_NON_STOP
            ''' <summary>
            ''' The payload is a single 4-byte StateID.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' State

            Public State As StateID

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_MIC_ON
            ''' <summary>
            ''' The payload is a single 4-byte StateID.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub

            ' State

            Public State As StateID

        End Class

        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_GPO
            ''' <summary>
            ''' Holds Gpo1 then Gpo2, each a 4-byte StateID, 8 bytes in all.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' gpo1

            Public Gpo1 As StateID

            ' gpo2
            Public Gpo2 As StateID

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_ONAIR
            ''' <summary>
            ''' Holds OnAir1 then OnAir2, each a 4-byte StateID.
            ''' </summary>
            Public Sub New()
                'Empty
            End Sub


            ' On air 1

            Public OnAir1 As StateID

            ' On air 2

            Public OnAir2 As StateID

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_SILENCE_DETECTION
            ''' <summary>
            ''' The only field is a SilenceStateID rather than a StateID, so the value read is IDLE
            ''' or ALARM, not INACTIVE or ACTIVE.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' State

            Public State As SilenceStateID

        End Class

        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_MODULE
            ''' <summary>
            ''' Uses the same eight-slot inline StateID layout as STATE_ON.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' Module

            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Public Modules As StateID() = New StateID(8 - 1) {}

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_CRM_MUTE
            ''' <summary>
            ''' The payload is a single 4-byte StateID.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' State

            Public State As StateID

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_TRACK
            ''' <summary>
            ''' Holds eight TrackID values inline, 32 bytes, with the same SizeConst and upper-bound
            ''' pairing as the other eight-slot classes.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' Module

            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Public Modules As TrackID() = New TrackID(8 - 1) {}

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_COMM
            ''' <summary>
            ''' Unlike the eight-slot classes, this holds only three inline values, 12 bytes.
            ''' SizeConst 3 and New StateID(3 - 1) must stay equal.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' Module

            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)> _
            Public Modules As StateID() = New StateID(3 - 1) {}

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_COUGH
            ''' <summary>
            ''' Uses the same three-slot, 12-byte layout as STATE_COMM.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' Module

            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)> _
            Public Modules As StateID() = New StateID(3 - 1) {}

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_VT
            ''' <summary>
            ''' Uses the eight-slot inline StateID layout, 32 bytes.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' Module
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> _
            Public Modules As StateID() = New StateID(8 - 1) {}

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class STATE_PHONE_RING
            ''' <summary>
            ''' The class is named STATE_PHONE_RING, while the CallbackID member is
            ''' STATE_PHONE_RINGING. It holds a single StateID.
            ''' </summary>
            Public Sub New()
                ' Empty
            End Sub


            ' State

            Public State As StateID

        End Class
        ' Struct
        <StructLayout(LayoutKind.Sequential)> _
        Public NotInheritable Class METERING
            ''' <summary>
            ''' Holds six 4-byte Single values in fixed order, 24 bytes: the prog, phones and crm
            ''' pairs, each left then right.
            ''' </summary>
            Public Sub New()
                'Empty
            End Sub

            Public prog_left_db As Single


            Public prog_right_db As Single


            Public phones_left_db As Single


            Public phones_right_db As Single


            Public crm_left_db As Single


            Public crm_right_db As Single

        End Class

#End Region

    End Class
End Namespace
