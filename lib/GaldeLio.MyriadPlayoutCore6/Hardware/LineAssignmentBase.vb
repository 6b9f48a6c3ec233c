Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    ''' <summary>
    ''' What a hardware line or device key is assigned to: an action it triggers (the *Control
    ''' classes) or a status it shows (the *Status classes). Value is the action or display, Reference
    ''' the player, favourite or item it concerns (-1 for none).
    ''' </summary>
    Public MustInherit Class LineAssignmentBase
        Protected Sub New(value As Integer, reference As Integer)
            Me.New(HardwareManagerBase.LineAssignmentTypeEnum.None, value, reference)
        End Sub

        Protected Sub New(assignmentType As HardwareManagerBase.LineAssignmentTypeEnum, value As Integer, reference As Integer)
            Me.AssignmentType = assignmentType
            Me.Value = value
            Me.Reference = reference
        End Sub

        ''' <summary>Which part of the program runs the action (the program selects on it).</summary>
        Public ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum

        Public Property Value As Integer
        ''' <summary>The action runs when the line clears as well as when it comes on.</summary>
        Public Property HasClearAction As Boolean
        Public Property Reference As Integer

        Public Overrides Function ToString() As String
            Return $"{Me.GetType.Name}({Value},{Reference})"
        End Function
    End Class

    ''' <summary>Which of a line's displays a status is shown on.</summary>
    Public Enum LineStatusDisplayEnum
        Status = 0
        StatusSecondary = 1
    End Enum
End Namespace
