Namespace GaldeLio.SmoothStream6
    ''' <summary>
    ''' Plays one file's audio from a position, at a volume. Device stand-in: there is no sound
    ''' card here, so the samples go nowhere; the position advances with time as it would.
    ''' </summary>
    Partial Public Class AudioPlayer
        ''' <summary>A position in the item at which the player tells its owner, with the owner's data.</summary>
        Public Class PositionNotification
            Public Property Reference As Integer
            Public Property Position As TimeSpan
            Public Property UserData As String
        End Class

        Private ReadOnly _Clock As New Diagnostics.Stopwatch
        Private _StartPosition As TimeSpan

        Public Property FileName As String
        Public Property Volume As Single = 1

        Public Property Position As TimeSpan
            Get
                Return _StartPosition + _Clock.Elapsed
            End Get
            Set(value As TimeSpan)
                _StartPosition = value
                If _Clock.IsRunning Then _Clock.Restart() Else _Clock.Reset()
            End Set
        End Property

        Public Sub Open(fileName As String, position As TimeSpan)
            Me.FileName = fileName
            _Clock.Reset()
            _StartPosition = position
        End Sub

        Public Sub Play()
            _Clock.Start()
        End Sub

        Public Sub Pause()
            _Clock.Stop()
        End Sub
    End Class
End Namespace
