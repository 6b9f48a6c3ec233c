Imports System.Net

Namespace GaldeLio.Licensing6
    ''' <summary>
    ''' A background renewal that the licence server did not grant: its HTTP status and text, and
    ''' the error met while reading a successful answer, if any.
    ''' </summary>
    Public Class BackgroundReauthenticationFailedEventArgs
        Inherits EventArgs

        Public Property TokenSuccess As Boolean?
        Public Property TokenStatus As HttpStatusCode?
        Public Property TokenContent As String
        Public Property Errors As Exception
    End Class
End Namespace
