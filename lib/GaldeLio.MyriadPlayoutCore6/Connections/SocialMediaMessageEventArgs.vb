Namespace GaldeLio.MyriadPlayoutCore6.Connections
    ''' <summary>A social media message, sent to a remote split player.</summary>
    Public Class SocialMediaMessageEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Copies the three values as given, with no checks; the properties stay settable
        ''' afterwards, and Destinations is one String rather than a list.
        ''' </summary>
        Public Sub New(destinations As String, message As String, source As SendSocialMessageSourceEnum)
            Me.Destinations = destinations
            Me.Message = message
            Me.Source = source
        End Sub

        Public Property Destinations As String
        Public Property Message As String
        Public Property Source As SendSocialMessageSourceEnum
    End Class
End Namespace
