Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ''' <summary>A line that toggles the preview: of the current item, or of the input.</summary>
    Public Class MediaPreviewControl
        Inherits LineAssignmentBase
        Public Enum ActionEnum
            PreviewCurrent
            PreviewInput
        End Enum

        Public Sub New(action As ActionEnum)
            MyBase.New(HardwareManagerBase.LineAssignmentTypeEnum.PreviewControl, action, -1)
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
