Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ' The actions a line or device key triggers; the program runs them on HardwareManager's LineEvent and OtherDeviceLineEvent.

    Public Class PlayerControl
        Inherits LineAssignmentBase
        ''' <summary>
        ''' Members count from 0 in the order written, and the base keeps the chosen member as
        ''' Value, which Action casts back, so inserting or reordering members changes which action
        ''' an existing Value reads as.
        ''' </summary>
        Public Enum ActionEnum
            CueoutOpenml
            PlayOnml
            SelectPlayer
            TogglePfl
            ToggleSolo
            CueFromStart
            FastForward
            Pause
            [Play]
            PlayPause
            Preview
            Rewind
            ShowInPlayPopup
            [Stop]
            TogglePreview
        End Enum

        ''' <summary>
        ''' Passes the Player type, the action and the player reference to the base; with
        ''' playerReference left out, Reference is -1, which lies outside the range PlayerIndex
        ''' counts from 1.
        ''' </summary>
        Public Sub New(action As ActionEnum, Optional playerReference As Integer = -1)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.Player, action, playerReference)
        End Sub

        ''' <summary>The player the action is for, counted from 1 (the assignment's Reference).</summary>
        Public Property PlayerIndex As Integer
            Get
                Return Reference
            End Get
            Set(value As Integer)
                Reference = value
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes the same Value the constructor set, so changing Action keeps the
        ''' assignment's type and player.
        ''' </summary>
        Public Property Action As ActionEnum
            Get
                ' CType turns any integer into an ActionEnum, so a Value with no matching member
                ' still comes back, just as a number no member is named for.
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Recorder actions name no recorder: the constructor always passes -1 as the reference.
    ''' </summary>
    Public Class RecorderControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            Cueout
            RecPlay
            Record
            SelectRecorder
            Abandon
            Pause
            [Resume]
            SaveStop
        End Enum

        Public Sub New(action As ActionEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.Recorder, action, -1)
        End Sub

        Public Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Log actions, also built with reference -1; their four members hold Values 0 to 3.
    ''' </summary>
    Public Class LogControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            LogIn
            LogOut
            JumpToNow
            SoftDeleteRestoreItem
        End Enum

        Public Sub New(action As ActionEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.LogControl, action, -1)
        End Sub

        Public Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Segment editor actions, passed under the SegmentEditor type, with no reference.
    ''' </summary>
    Public Class SegEditorControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            OpenML
            PrevItem
            StartStop
            ToggleEdit
            Up
            AudioSourceRelease
            FadeNow
        End Enum

        Public Sub New(action As ActionEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.SegmentEditor, action, -1)
        End Sub

        Public Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Dashboard actions; the reference given here is the same Reference that ItemNumber in
    ''' DashboardControl.Item.vb reads and writes.
    ''' </summary>
    Public Class DashboardControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            [Set]
            ClearException
        End Enum

        ''' <summary>
        ''' dashboardReference becomes Reference, and so the item number; left out, it is -1.
        ''' </summary>
        Public Sub New(action As ActionEnum, Optional dashboardReference As Integer = -1)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.DashboardView, action, dashboardReference)
        End Sub

        Public Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' QAE actions are passed under the QaeControl type, not the separate QaeController member of
    ''' LineAssignmentTypeEnum.
    ''' </summary>
    Public Class QaeControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            Cancel
            LineCancel
            LineVolDown
            LineVolUp
            NextFolder
            PreviousFolder
            SelectQae
            SetHung
            Unlock
            Up
            DisableAuto
            Dub
            EnableAuto
            EnableFreeze
            Go
            StartNow
            ToggleAuto
            ToggleFreeze
            TogglePlayPause
        End Enum

        ''' <summary>
        ''' Takes no reference, so every QAE action is built with Reference -1.
        ''' </summary>
        Public Sub New(action As ActionEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.QaeControl, action, -1)
        End Sub

        Public Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Media view actions, passed under the MediaView type with no reference.
    ''' </summary>
    Public Class MediaViewControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            EnterSelection
            SelectButtonLeft
            SwitchToList
            Hook
            [Play]
            [Stop]
        End Enum

        Public Sub New(action As ActionEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.MediaView, action, -1)
        End Sub

        Public Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Media editor actions are passed under the FromMediaEditor type.
    ''' </summary>
    Public Class MediaEditorControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            PageLeft
            PageRight
            StartStop
            ToneGen
            TrackInfo
            MarkExtroStart
            MarkHookEnd
            MarkHookStart
            MarkInEnd
            MarkInStart
            [Play]
            PlayHook
        End Enum

        Public Sub New(action As ActionEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.FromMediaEditor, action, -1)
        End Sub

        Public Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The type passed is OACControl, which LineAssignmentTypeEnum defines as equal to
    ''' OnAirControl, so these assignments compare equal to either name.
    ''' </summary>
    Public Class OACControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            Disable
            DisableNowPlaying
            Enable
            EnableNowPlaying
            LatchingEnableNowPlaying
            LatchingRequestReleaseControl
            ReleaseControl
            RequestControl
            ''' <summary>
            ''' Enabled is a member apart from Enable, with Value 8 against Enable's 2.
            ''' </summary>
            Enabled
        End Enum

        Public Sub New(action As ActionEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.OACControl, action, -1)
        End Sub

        Public Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Network break actions, passed under the MyriadNetworkControl type with no reference.
    ''' </summary>
    Public Class MyriadNetworkControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            OutgoingBreakStart
            OutgoingBreakEnd
        End Enum

        Public Sub New(action As ActionEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.MyriadNetworkControl, action, -1)
        End Sub

        Public Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class OtherControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            ReleaseLoops
        End Enum

        ''' <summary>
        ''' Passes 0, the Value of ReleaseLoops as the enum's first member, so a control built this
        ''' way reads as ReleaseLoops until Action is set.
        ''' </summary>
        Public Sub New()
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.Other, 0, -1)
        End Sub

        Public Sub New(action As ActionEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.Other, action, -1)
        End Sub

        Public Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
            Set(value As ActionEnum)
                Me.Value = value
            End Set
        End Property
    End Class
End Namespace
Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ''' <summary>Fires the favourite (cart wall pad) FavouriteIndex of the current set.</summary>
    Public Class FavouriteControl
        Inherits LineAssignmentBase

        ''' <summary>
        ''' Unlike the other controls, calls the base's two-argument constructor with 0 and -1; the
        ''' favourite is chosen afterwards through FavouriteIndex.
        ''' </summary>
        Public Sub New()
            MyBase.New(0, -1)
        End Sub

        ''' <summary>
        ''' Reads and writes Reference, so FavouriteIndex and Reference are one value.
        ''' </summary>
        Public Property FavouriteIndex As Integer
            Get
                Return Reference
            End Get
            Set(value As Integer)
                Reference = value
            End Set
        End Property
    End Class
End Namespace
Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ''' <summary>Selects the layout LayoutIndex (from 1).</summary>
    Public Class LayoutControl
        Inherits LineAssignmentBase

        Public Sub New(layoutIndex As Integer)
            ' The Value is always 0, since a layout has no actions; the layout index goes in
            ' Reference.
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.Layout, 0, layoutIndex)
        End Sub

        ''' <summary>
        ''' Read-only, so a LayoutControl keeps the index it was built with.
        ''' </summary>
        Public ReadOnly Property LayoutIndex As Integer
            Get
                Return Reference
            End Get
        End Property
    End Class

    ''' <summary>Plays, cues or stops the media item MediaId in the player that holds it (or loads it).</summary>
    Public Class MediaItemControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            CueFromStart
            FastForward
            Pause
            [Play]
            PlayPause
            Preview
            Rewind
            [Stop]
            TogglePreview
        End Enum

        ''' <summary>
        ''' mediaId becomes Reference; Action and MediaId are read-only, so both stay as built.
        ''' </summary>
        Public Sub New(action As ActionEnum, mediaId As Integer)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.MediaItem, action, mediaId)
        End Sub

        Public ReadOnly Property Action As ActionEnum
            Get
                Return CType(Value, ActionEnum)
            End Get
        End Property

        Public ReadOnly Property MediaId As Integer
            Get
                Return Reference
            End Get
        End Property

        ''' <summary>
        ''' True only for a MediaId above 0; a control built with mediaId 0 or -1 names no item.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return MediaId > 0
            End Get
        End Property
    End Class

    ''' <summary>Runs CommandText when the line comes on and ClearedCommandText when it clears.</summary>
    Public Class CommandProcessorControl
        Inherits LineAssignmentBase

        Public Sub New()
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.CommandProcessor, 0, -1)
            ' Set here and in no other control in this file, matching the ClearedCommandText this
            ' class carries.
            HasClearAction = True
        End Sub

        ''' <summary>
        ''' Both texts start empty rather than Nothing.
        ''' </summary>
        Public Property CommandText As String = ""
        Public Property ClearedCommandText As String = ""
        Public Property UseLegacyCommandFormat As Boolean
    End Class
End Namespace
