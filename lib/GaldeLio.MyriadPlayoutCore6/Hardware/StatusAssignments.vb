Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ' The statuses a device line shows; HardwareManager.SetHardwareStatusLines sets the lines that show one.

    Public Class PlayerStatus
        Inherits LineAssignmentBase
        Public Enum DisplayEnum
            NotesStatusChip
            Pfl
            PlayerState
            Solo
            Status
            StatusChip
        End Enum

        Public Sub New(display As DisplayEnum, Optional playerReference As Integer = -1)
            MyBase.New(display, playerReference)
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

    Public Class RecorderStatus
        Inherits LineAssignmentBase
        Public Enum DisplayEnum
            Notes
            RecStatus
            RecorderStateName
            StatusChip
        End Enum

        Public Sub New()
            MyBase.New(0, -1)
        End Sub

        Public Sub New(display As DisplayEnum)
            MyBase.New(display, -1)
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
        Public Enum DisplayEnum
            ButtonReserved
            SegmentTimingText
            Status
            StatusAlert
        End Enum

        Public Sub New(display As DisplayEnum)
            MyBase.New(display, -1)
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

        Public Sub New(display As DisplayEnum, Optional favouriteReference As Integer = -1)
            MyBase.New(display, favouriteReference)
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
        End Enum

        Public Sub New(display As DisplayEnum, Optional qaeReference As Integer = -1)
            MyBase.New(display, qaeReference)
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

        Public Sub New(display As DisplayEnum)
            MyBase.New(display, -1)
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
        End Enum

        Public Sub New(display As DisplayEnum)
            MyBase.New(display, -1)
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
