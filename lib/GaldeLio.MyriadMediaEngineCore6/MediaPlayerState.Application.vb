Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaPlayerState
        ''' <summary>Whether the item has a loop that is playing out (its active loop is set).</summary>
        Public ReadOnly Property HasActiveLoop As Boolean
            Get
                Return ActiveLoop IsNot Nothing
            End Get
        End Property

        Partial Public Class PlayerEventArgs
            ''' <summary>A second value of the action (a position notification's media id).</summary>
            Public Property NewValue2 As Integer
        End Class
    End Class

    Partial Public Class MediaEngine
        ''' <summary>The station the engine plays for; -1 while it serves none.</summary>
        Public Property StationId As Integer = -1
    End Class
End Namespace
