Imports GaldeLio.HardCoreClient6

Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    Partial Public MustInherit Class OtherDeviceBase
        Partial Public Class StatusDisplayLine
            ''' <summary>What the line shows (its Status).</summary>
            Public ReadOnly Property Assignment As LineAssignmentBase
                Get
                    ' Returns the Status object given to the constructor, under the name that
                    ' other code reads a line's assignment by.
                    Return Status
                End Get
            End Property

            ''' <summary>Sets the line on its device.</summary>
            Public Sub SetState(newState As HardwareLineStateEnum, pulseDuration As TimeSpan)
                ' Goes through the owning device, so that device's SetStatusDisplayLine override
                ' decides what the state and the pulse do; a MixerInterface's override is empty,
                ' so on a mixer this has no effect.
                Owner.SetStatusDisplayLine(Me, newState, pulseDuration)
            End Sub
        End Class
    End Class
End Namespace
