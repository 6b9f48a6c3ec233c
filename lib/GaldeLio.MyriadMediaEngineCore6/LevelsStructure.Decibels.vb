Namespace GaldeLio.Multimedia6
    Partial Public Structure LevelsStructure
        ''' <summary>Sets both levels from decibels (0 dB is 1).</summary>
        Public Sub SetFromDecibels(leftDecibels As Double, rightDecibels As Double)
            LeftLevel = Math.Pow(10, leftDecibels / 20)
            RightLevel = Math.Pow(10, rightDecibels / 20)
        End Sub
    End Structure
End Namespace
