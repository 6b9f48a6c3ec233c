Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>What a user may do in the Myriad programs, given by the user's security group.</summary>
    Public Class MyriadPermissions
        Public Property MediaItems As New MediaItemPermissions
        Public Property General As New GeneralPermissions
        Public Property Log As New LogPermissions
        Public Property StationConnections As New StationConnectionPermissions

        ''' <summary>The user's rights over media items.</summary>
        Public Class MediaItemPermissions
            ''' <summary>The first media id of the user's own range (0 when the user has none).</summary>
            Public Property PersonalMediaRangeStartId As Integer
            ''' <summary>The media id ranges the user may write items into.</summary>
            Public Property WriteRanges As New List(Of MediaRange)
        End Class

        Public Class GeneralPermissions
            Public Property CanEditDatabaseSettings As Boolean
            Public Property CanEditStationAttributes As Boolean
            Public Property CanEditScheduleClocks As Boolean
            Public Property CanEditApplicationSettings As Boolean
            Public Property CanSetMediaItemScheduling As Boolean
        End Class

        ''' <summary>The user's rights over the logs: with RestrictStationAccess only the stations listed in AllowedStations ("database/stationId").</summary>
        Public Class LogPermissions
            Public Property RestrictStationAccess As Boolean
            Public Property AllowedStations As New List(Of String)
            Public Property CanMassEditLog As Boolean
        End Class

        Public Class StationConnectionPermissions
            Public Property CanUpdateNowPlayingInformation As Boolean = True
        End Class

        Public Function CanUserAccessDatabase(databaseName As String) As Boolean
            Return Not Log.RestrictStationAccess OrElse Log.AllowedStations.Any(Function(s) s.StartsWith(databaseName & "/", StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function CanUserAccessStation(databaseName As String, stationId As Integer) As Boolean
            Return Not Log.RestrictStationAccess OrElse Log.AllowedStations.Contains($"{databaseName}/{stationId}", StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>Every right, as an administrator has.</summary>
        Public Shared Function GetAdministratorPermissions() As MyriadPermissions
            Dim result As New MyriadPermissions
            With result.General
                .CanEditDatabaseSettings = True
                .CanEditStationAttributes = True
                .CanEditScheduleClocks = True
                .CanEditApplicationSettings = True
                .CanSetMediaItemScheduling = True
            End With
            result.Log.CanMassEditLog = True
            result.MediaItems.WriteRanges.Add(New MediaRange With {.StartId = 1, .EndId = Integer.MaxValue})
            Return result
        End Function
    End Class
End Namespace
