Namespace GaldeLio.Multimedia6
    ''' <summary>The audio levels of a stereo signal, left and right.</summary>
    Public Structure LevelsStructure
        Public Sub New(leftLevel As Double, rightLevel As Double)
            Me.LeftLevel = leftLevel
            Me.RightLevel = rightLevel
        End Sub

        Public Property LeftLevel As Double
        Public Property RightLevel As Double
    End Structure
End Namespace
