' Declares, in this part of the partial ActiveStationInfo class, the states an automatic schedule
' can report, with extra names for the zero state so callers can use whichever wording fits.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Windows.Threading
Imports GaldeLio.Common.Configuration
Imports GaldeLio.Common.Hardware
Imports GaldeLio.Common.Logging
Imports GaldeLio.Common.Logging.ScheduleLogger
Imports GaldeLio.Common.SchedulePlayback
Imports GaldeLio.Common6.SystemTime
Imports GaldeLio.Common6.UI
Imports GaldeLio.Common6.WPF
Imports GaldeLio.Encoder1.Services
Imports GaldeLio.HardCoreClient6.Routing
Imports GaldeLio.MyriadAXWrappers
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Data
Imports GaldeLio.MyriadDatabaseCore6.Framework
Imports GaldeLio.MyriadDatabaseCore6.Music
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayout6.My
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.AutoPlayer
Imports GaldeLio.MyriadPlayoutCore6.Creation
Imports GaldeLio.MyriadPlayoutCore6.Events
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadPlayoutCore6.Hardware.AudioRecorder
Imports GaldeLio.MyriadPlayoutCore6.Hardware.OtherDeviceBase
Imports GaldeLio.MyriadPlayoutCore6.Hardware.SoundDevice
Imports GaldeLio.MyriadPlayoutCore6.OBSWebsockets
Imports GaldeLio.MyriadPlayoutCore6.Recorder.Metadata
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.AutoPlayerVMs
Imports GaldeLio.MyriadPlayoutCore6.Vote
Imports GaldeLio.OnAir5.Hardware
Imports GaldeLio.OnAir5.Json
Imports GaldeLio.Publishing6
Imports GaldeLio.SmoothStream6.Communications
Imports GongSolutions.Wpf.DragDrop
Imports Grpc.Core
Imports Microsoft.VisualBasic.ApplicationServices
Imports PIEHid32Net
Imports SoundTouch
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Input
Imports Telerik.Windows.Data


Partial Public Class ActiveStationInfo
    Implements INotifyPropertyChanged

#Region " Public Enums "
    ''' <summary>
    ''' Members take implicit values in declaration order, so Off is 0, Pending 1, Cancelled 2 and
    ''' Running 3. A field of this type that was never assigned therefore reads as Off.
    ''' </summary>
    Public Enum AutoScheduleStatusEnum
        ''' <summary>
        ''' Inserting a member above an existing one renumbers every member below it, which matters
        ''' wherever these values are stored or compared as integers.
        ''' </summary>
        Off
        Pending
        Cancelled
        Running
        ''' <summary>
        ''' NotStarted and Idle are aliases equal to 0, not new states. They compare equal to Off,
        ''' and ToString on 0 may return any of the three names, so the text cannot tell them apart.
        ''' </summary>
        NotStarted = Off
        Idle = Off
    End Enum
#End Region


End Class
