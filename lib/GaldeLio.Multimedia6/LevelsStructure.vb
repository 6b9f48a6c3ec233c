Namespace GaldeLio.Multimedia6
    ''' <summary>A stereo pair of audio levels.</summary>
    Public Structure LevelsStructure
        Public LeftLevel As Double
        Public RightLevel As Double

        Public Sub New(leftLevel As Double, rightLevel As Double)
            Me.LeftLevel = leftLevel
            Me.RightLevel = rightLevel
        End Sub
    End Structure
End Namespace
