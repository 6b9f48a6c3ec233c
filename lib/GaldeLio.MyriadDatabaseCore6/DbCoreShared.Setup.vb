Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public NotInheritable Class DbCoreShared
        ''' <summary>Writes the station settings (those the database's settings hand out) with the database's other settings.</summary>
        Public Shared Async Function WriteStationSettingsAsync(database As MyriadDatabase, settings As StationSettings, silentMode As Boolean) As Task(Of BooleanResult)
            Try
                Return New BooleanResult(Await database.WriteDatabaseSettingsAsync(database.DatabaseSettings))
            Catch ex As Exception When TypeOf ex Is SqlClient.SqlException OrElse TypeOf ex Is InvalidOperationException
                ReportError("writing the station settings", ex, silentMode)
                Return New BooleanResult(False, ex)
            End Try
        End Function
    End Class

    ''' <summary>The schedule's stored defaults of a database's stations.</summary>
    Partial Public Class ScheduleStorage
        Private ReadOnly _Database As MyriadDatabase

        Friend Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        ''' <summary>
        ''' Fills in the station's scheduling defaults that are not set yet (in the database's
        ''' settings; nothing is written): whether another system schedules its logs.
        ''' </summary>
        Public Function CheckCreateDefaultsAsync(stationId As Integer, thirdPartyScheduling As Boolean, silentMode As Boolean) As Task
            If _Database.DatabaseSettings.Setting("Scheduling.ThirdParty", stationId) Is Nothing Then
                _Database.DatabaseSettings.Setting("Scheduling.ThirdParty", stationId) = thirdPartyScheduling
            End If
            Return Task.CompletedTask
        End Function
    End Class

    Partial Public Class MyriadDatabase
        Private _ScheduleStorage As ScheduleStorage

        Public ReadOnly Property ScheduleStorage As ScheduleStorage
            Get
                If _ScheduleStorage Is Nothing Then _ScheduleStorage = New ScheduleStorage(Me)
                Return _ScheduleStorage
            End Get
        End Property
    End Class

    Partial Public Class SharedSettings
        ''' <summary>Reads the profile's settings, quietly and without trying the SQL server.</summary>
        Public Function LoadProfile(profileName As String) As LoadSettingsResultEnum
            Return LoadProfile(profileName, False, LoadProfileReportingLevelFlags.None)
        End Function
    End Class
End Namespace
