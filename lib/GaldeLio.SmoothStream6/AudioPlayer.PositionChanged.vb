Namespace GaldeLio.SmoothStream6
    Partial Public Class AudioPlayer
        ''' <summary>The position the player has reached in the item.</summary>
        Public Class PositionChangedEventArgs
            Inherits EventArgs

            Public ReadOnly Property Position As TimeSpan

            Public Sub New(position As TimeSpan)
                Me.Position = position
            End Sub
        End Class
    End Class
End Namespace
