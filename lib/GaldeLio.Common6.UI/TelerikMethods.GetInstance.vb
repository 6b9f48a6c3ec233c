Namespace GaldeLio.Common6.UI
    Partial Public Class TelerikMethods
        ''' <summary>The one theme state (Current), as the XAML names it.</summary>
        Public Shared ReadOnly Property GetInstance As TelerikMethods
            Get
                Return Current
            End Get
        End Property
    End Class
End Namespace
