' Stand-in for Telerik's RadPasswordBox: shows a plain WPF PasswordBox (which can't be derived
' from) and passes its Password through.
Namespace Telerik.Windows.Controls
    Public Class RadPasswordBox
        Inherits ContentControl

        Private ReadOnly _Box As New PasswordBox

        Public Sub New()
            Content = _Box
        End Sub

        Public Property Password As String
            Get
                Return _Box.Password
            End Get
            Set(value As String)
                _Box.Password = value
            End Set
        End Property
    End Class
End Namespace
