Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ' The actions a device key triggers; the program runs them on HardwareManager.OtherDeviceLineEvent.

    Public Class PlayerControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            CueoutOpenml
            PlayOnml
            SelectPlayer
            TogglePfl
            ToggleSolo
        End Enum

        Public Sub New(action As ActionEnum, Optional playerReference As Integer = -1)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.Player, action, playerReference)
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

    Public Class RecorderControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            Cueout
            RecPlay
            Record
            SelectRecorder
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

    Public Class LogControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            LogIn
            LogOut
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

    Public Class SegEditorControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            OpenML
            PrevItem
            StartStop
            ToggleEdit
            Up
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

    Public Class DashboardControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            [Set]
        End Enum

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
        End Enum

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

    Public Class MediaViewControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            EnterSelection
            SelectButtonLeft
            SwitchToList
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

    Public Class MediaEditorControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            PageLeft
            PageRight
            StartStop
            ToneGen
            TrackInfo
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
End Namespace
Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ''' <summary>Fires the favourite (cart wall pad) FavouriteIndex of the current set.</summary>
    Public Class FavouriteControl
        Inherits LineAssignmentBase

        Public Sub New()
            MyBase.New(0, -1)
        End Sub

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
