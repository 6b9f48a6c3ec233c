Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ' The statuses a line or device lamp shows; HardwareManager.SetHardwareStatusLines sets the device lines that show one.

    Public Class PlayerStatus
        Inherits LineAssignmentBase
        ''' <summary>
        ''' Display values are stored in Value as the members' positions, from NotesStatusChip 0 to
        ''' StatusChip 5. SetStatusLines picks a line when its Value equals the display asked for,
        ''' so inserting or reordering members changes which lines match a given number.
        ''' </summary>
        Public Enum DisplayEnum
            NotesStatusChip
            Pfl
            PlayerState
            Solo
            Status
            StatusChip
        End Enum

        ''' <summary>
        ''' playerReference becomes Reference, and the default -1 means no particular player. A
        ''' SetStatusLines call that passes a reference picks this line only when the two are equal,
        ''' so a -1 line is reached by a call with no reference or with -1.
        ''' </summary>
        Public Sub New(display As DisplayEnum, Optional playerReference As Integer = -1)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.Player, display, playerReference)
        End Sub

        ''' <summary>
        ''' Display and Value are one stored number: the getter casts Value and the setter writes
        ''' it, so changing either changes both. A Value outside the enum comes back as an unnamed
        ''' enum value rather than as an error.
        ''' </summary>
        Public Property Display As DisplayEnum
            Get
                Return CType(Value, DisplayEnum)
            End Get
            Set(value As DisplayEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class RecorderStatus
        Inherits LineAssignmentBase
        Public Enum DisplayEnum
            Notes
            RecStatus
            RecorderStateName
            StatusChip
        End Enum

        ''' <summary>
        ''' Value 0 is DisplayEnum.Notes, so this is the same as New(DisplayEnum.Notes).
        ''' </summary>
        Public Sub New()
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.Recorder, 0, -1)
        End Sub

        Public Sub New(display As DisplayEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.Recorder, display, -1)
        End Sub

        Public Property Display As DisplayEnum
            Get
                Return CType(Value, DisplayEnum)
            End Get
            Set(value As DisplayEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class SegEditorStatus
        Inherits LineAssignmentBase
        ' The segue editor's states, as display values the program sets lines with.
        Public Const Playing As Integer = DisplayEnum.Playing, DoneComplete As Integer = DisplayEnum.DoneComplete,
                     Reserved As Integer = DisplayEnum.Reserved, Fault As Integer = DisplayEnum.Fault
        ''' <summary>
        ''' The constants above take their numbers from this enum (Playing 4, DoneComplete 5,
        ''' Reserved 6, Fault 7), so they follow any reordering here. Because they are Integers,
        ''' they can be passed as a display number without a cast.
        ''' </summary>
        Public Enum DisplayEnum
            ButtonReserved
            SegmentTimingText
            Status
            StatusAlert
            Playing
            DoneComplete
            Reserved
            Fault
        End Enum

        Public Sub New(display As DisplayEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.SegmentEditor, display, -1)
        End Sub

        Public Property Display As DisplayEnum
            Get
                Return CType(Value, DisplayEnum)
            End Get
            Set(value As DisplayEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class FavouriteStatus
        Inherits LineAssignmentBase
        Public Enum DisplayEnum
            FavouriteName
            LinkedStatus
            PlayerNameTop
            StatusChip
        End Enum

        ''' <summary>
        ''' Unlike the other statuses here, this one gets AssignmentType None, so a selection on
        ''' AssignmentType alone doesn't single it out. SetStatusLines tells it apart by its type.
        ''' </summary>
        Public Sub New(display As DisplayEnum, Optional favouriteReference As Integer = -1)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.None, display, favouriteReference)
        End Sub

        Public Property Display As DisplayEnum
            Get
                Return CType(Value, DisplayEnum)
            End Get
            Set(value As DisplayEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class QaeStatus
        Inherits LineAssignmentBase
        ''' <summary>
        ''' There are twenty display values, from 0 (Hung) to 19 (QaeStatusStop). The Qae mode and
        ''' status members come last, so their numbers run from 13 to 19.
        ''' </summary>
        Public Enum DisplayEnum
            Hung
            IconBottom
            IconTop
            IsRunning
            IsStopped
            LineCancel
            LineDecrease
            LineSlider
            QaeState
            StatusCancel
            StatusLower
            StatusOverride
            StatusUp
            QaeModeAuto
            QaeModeManual
            QaeModeOff
            QaeStatusClose
            QaeStatusOpen
            QaeStatusPostExtro
            QaeStatusStop
        End Enum

        ''' <summary>
        ''' qaeReference becomes Reference, which the StationId property reads and writes as the
        ''' same number.
        ''' </summary>
        Public Sub New(display As DisplayEnum, Optional qaeReference As Integer = -1)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.QaeController, display, qaeReference)
        End Sub

        Public Property Display As DisplayEnum
            Get
                Return CType(Value, DisplayEnum)
            End Get
            Set(value As DisplayEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class MediaEditorStatus
        Inherits LineAssignmentBase
        Public Enum DisplayEnum
            Status
        End Enum

        ''' <summary>
        ''' Built through this constructor with the single member, a MediaEditorStatus has Value 0
        ''' and Reference -1, so all such lines match one SetStatusLines(Of MediaEditorStatus)(0,
        ''' ...) call.
        ''' </summary>
        Public Sub New(display As DisplayEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.FromMediaEditor, display, -1)
        End Sub

        Public Property Display As DisplayEnum
            Get
                Return CType(Value, DisplayEnum)
            End Get
            Set(value As DisplayEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class OACStatus
        Inherits LineAssignmentBase
        Public Enum DisplayEnum
            IsPlayoutOnAirController
            Primary
            Secondary
        End Enum

        ''' <summary>
        ''' The reference is fixed at -1, so SetStatusLines reaches these lines when it is called
        ''' without a reference or with -1.
        ''' </summary>
        Public Sub New(display As DisplayEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.Automation, display, -1)
        End Sub

        Public Property Display As DisplayEnum
            Get
                Return CType(Value, DisplayEnum)
            End Get
            Set(value As DisplayEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class OCPStatus
        Inherits LineAssignmentBase
        ''' <summary>
        ''' Connected is 0 and Disconnected is 1. They are separate display values, so setting lines
        ''' for one state doesn't touch a line assigned to the other.
        ''' </summary>
        Public Enum DisplayEnum
            Connected
            Disconnected
        End Enum

        Public Sub New(display As DisplayEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.OCPStatus, display, -1)
        End Sub

        Public Property Display As DisplayEnum
            Get
                Return CType(Value, DisplayEnum)
            End Get
            Set(value As DisplayEnum)
                Me.Value = value
            End Set
        End Property
    End Class

    Public Class MyriadNetworkStatus
        Inherits LineAssignmentBase
        Public Enum DisplayEnum
            Connected
            Disconnected
        End Enum

        ''' <summary>
        ''' The numbering is the same as OCPStatus (Connected 0, Disconnected 1). SetStatusLines
        ''' also checks the type, so a MyriadNetworkStatus line never matches an OCPStatus call with
        ''' the same number.
        ''' </summary>
        Public Sub New(display As DisplayEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.MyriadNetworkStatus, display, -1)
        End Sub

        Public Property Display As DisplayEnum
            Get
                Return CType(Value, DisplayEnum)
            End Get
            Set(value As DisplayEnum)
                Me.Value = value
            End Set
        End Property
    End Class
End Namespace
