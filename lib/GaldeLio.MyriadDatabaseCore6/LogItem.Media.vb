Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LogItem
        ''' <summary>The ID of the media item the item plays (0 for none).</summary>
        Public Property MediaId As Integer

        ''' <summary>The item's reference in its log (that of its ItemSequence).</summary>
        Public ReadOnly Property Reference As Integer
            Get
                Return ItemSequence.Reference
            End Get
        End Property
    End Class
End Namespace
