' Represents one device control as a line that the hardware layer can query. The control it maps
' to is fixed at construction. Press state, LED state and the on and off colours are plain fields
' that other code sets. GetState reports the stored LED state.
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadPlayoutCore6.Hardware

Namespace DRAirence

    Friend Class DRAirenceButton
        Inherits OtherDeviceLineBase

        Public IsPressed As Boolean
        Friend LedState As HardwareLineStateEnum = HardwareLineStateEnum.Unknown
        Friend OnColor As NativeMethods.colors_t = NativeMethods.colors_t.GREEN
        Friend OffColor As NativeMethods.colors_t = NativeMethods.colors_t.NONE

        Public RelatedDisplayButtons As New List(Of Integer)
        Public Actions As OtherDeviceLineActions

        ''' <summary>
        ''' Private, so a button can only be created with a control item.
        ''' </summary>
        Private Sub New()
        End Sub

        Private _ControlItem As NativeMethods.ControlEnum
        Public ReadOnly Property ControlItem As NativeMethods.ControlEnum
            Get
                Return _ControlItem
            End Get
        End Property


        Public Sub New(controlItem As NativeMethods.ControlEnum)
            Me.New()
            _ControlItem = controlItem
        End Sub


        Public Overrides Function ToString() As String
            Return String.Format("{0}", ControlItem.ToString)
        End Function


        ''' <summary>
        ''' displayReference plays no part here. Both branches return LedState, which stays Unknown
        ''' until something sets it.
        ''' </summary>
        Public Overrides Function GetState(displayReference As Integer) As HardwareLineStateEnum

            If LedState = HardwareLineStateEnum.Unknown Then
                Return HardwareLineStateEnum.Unknown
            Else
                Return LedState
            End If

        End Function

    End Class

End Namespace
