Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6.Connections.Api
    ''' <summary>The playout program's status as its REST API reports it: its media engine and each open station's playout.</summary>
    Public Class PlayoutApplicationStatus
        Inherits VoidResult

        ''' <summary>One open station's on-air control and playout state.</summary>
        Public Class StationStatus
            Public Property StationId As Integer
            Public Property StationName As String
            Public Property OnAirStatus As OnAirControl.StatusEnum
            Public Property QaeCurrentMode As DbCoreShared.QaeModeEnum
            Public Property QaeCurrentItemInformation As String
            Public Property QaeCurrentItemStartTimeUtc As Date?
            Public Property QaeHasDatabaseConnectionIssue As Boolean
        End Class

        Public Property MediaEngineType As MediaEngine.PlayerTypeEnum
        Public Property SupportExpiryStatus As String
        Public Property RemoteMediaEngineConnectionState As Grpc.Core.ChannelState
        Public Property Stations As List(Of StationStatus)

        Public Sub New()
        End Sub

        ''' <summary>The status could not be read: why, and the exception that stopped it.</summary>
        Public Sub New(failMessage As String, ex As Exception)
            MyBase.New(failMessage)
            Exception = ex
        End Sub

        ''' <summary>Readies the status to be filled: an empty station list.</summary>
        Public Sub InitialiseProperties()
            Stations = New List(Of StationStatus)
        End Sub
    End Class
End Namespace
