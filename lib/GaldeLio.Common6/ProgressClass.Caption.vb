Namespace GaldeLio.Common6
    Partial Public Class ProgressClass
        Public Sub New()
        End Sub

        ''' <summary>A job shown with its caption, which is also its first action.</summary>
        Public Sub New(caption As String)
            MultiLineCaption = caption
            AddAction(caption)
        End Sub
    End Class
End Namespace
