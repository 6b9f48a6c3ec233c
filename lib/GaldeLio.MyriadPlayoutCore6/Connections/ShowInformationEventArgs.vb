Imports GaldeLio.MyriadCore6.NowPlaying

Namespace GaldeLio.MyriadPlayoutCore6.Connections
    ''' <summary>A station's current show information, sent to a remote split player.</summary>
    Public Class ShowInformationEventArgs
        Inherits EventArgs

        Public Sub New(stationId As Integer, showInformation As ShowInformation)
            Me.StationId = stationId
            Me.ShowInformation = showInformation
        End Sub

        Public Property StationId As Integer
        Public Property ShowInformation As ShowInformation
    End Class
End Namespace
