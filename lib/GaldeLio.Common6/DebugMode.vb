Namespace GaldeLio.Common6
    ''' <summary>
    ''' The kind of a debug log entry. An entry is written only while its kind is switched on.
    ''' </summary>
    Public Enum DebugMode
        Off
        Trace
        Debug
        eProc
        Test
        [On]
        Informational
        Methods
        Grpc
        Info
        Information
        detail
        Standard
        Warning
        Normal
        High
        Detailed
        Exception
        [Error]
        Verbose
        Commands
        Console
        PlayoutCore
        Minimal
        Connections
        OCP
        Auto
        Enter
        Failed
        DetailedDebug
        NoWrite
        Hardware
        MethodEnterExit
        Startup
        Unusual
        Automatic
        Setup
        Problem
        Mixers
        dbgNone
        dbgHardware
        JustInternalRoutines
        Logic
        Framework
        Player
    End Enum

    ''' <summary>
    ''' Marks a type whose texts are not to be translated.
    ''' </summary>
    <AttributeUsage(AttributeTargets.All, Inherited:=False)>
    Public NotInheritable Class NotLocalizableAttribute
        Inherits Attribute
    End Class
End Namespace
