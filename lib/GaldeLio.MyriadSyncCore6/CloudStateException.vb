Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>
    ''' Raised when the state needed to sync (network, storage, database) is not there.
    ''' IsFatal tells that the sync cannot continue at all.
    ''' </summary>
    Public Class CloudStateException
        Inherits Exception

        Public ReadOnly Property IsFatal As Boolean

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, isFatal As Boolean)
            MyBase.New(message)
            Me.IsFatal = isFatal
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
