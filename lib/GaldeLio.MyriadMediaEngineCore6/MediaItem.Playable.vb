Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class MediaItem
        ''' <summary>A file to play, or items to choose from.</summary>
        Public ReadOnly Property HasPlayableContent As Boolean
            Get
                Return Not String.IsNullOrEmpty(FileName) OrElse (RotationItems IsNot Nothing AndAlso RotationItems.Count > 0)
            End Get
        End Property
    End Class
End Namespace
