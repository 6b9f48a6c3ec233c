Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6.Schedule
    ''' <summary>A schedule clock of a station (table Clocks): its name and what it holds, kept as it was written.</summary>
    Public Class Clock
        Public Property ClockId As Integer
        Public Property StationAttributesId As Integer
        Public Property Name As String = ""
        Public Property ClockData As String = ""
    End Class
End Namespace

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class ScheduleStorage
        ''' <summary>The clock of that id; Nothing when there is none (reported unless silent when it can't be read).</summary>
        Public Async Function ReadClockAsync(clockId As Integer, owner As Object, stationAttributesId As Integer, includeDeleted As Boolean, silentMode As Boolean) As Task(Of Schedule.Clock)
            Try
                Using connection = Await _Database.GetConnectionAsync(), command As New SqlCommand("SELECT StationAttributesId, Name, ClockData FROM Clocks WHERE ClockId = @ClockId", connection)
                    command.Parameters.AddWithValue("@ClockId", clockId)
                    Using reader = Await command.ExecuteReaderAsync()
                        If Not Await reader.ReadAsync() Then Return Nothing
                        Return New Schedule.Clock With {.ClockId = clockId, .StationAttributesId = reader.GetInt32(0), .Name = reader.GetString(1), .ClockData = If(reader.IsDBNull(2), "", reader.GetString(2))}
                    End Using
                End Using
            Catch ex As SqlException
                ReportError("reading a clock", ex, silentMode)
                Return Nothing
            End Try
        End Function

        Public Async Function WriteClockAsync(clock As Schedule.Clock, silentMode As Boolean) As Task(Of Boolean)
            Try
                Using connection = Await _Database.GetConnectionAsync(), command As New SqlCommand("UPDATE Clocks SET StationAttributesId = @StationAttributesId, Name = @Name, ClockData = @ClockData WHERE ClockId = @ClockId; " &
                                                                                                   "IF @@ROWCOUNT = 0 INSERT INTO Clocks (ClockId, StationAttributesId, Name, ClockData) VALUES (@ClockId, @StationAttributesId, @Name, @ClockData)", connection)
                    command.Parameters.AddWithValue("@ClockId", clock.ClockId)
                    command.Parameters.AddWithValue("@StationAttributesId", clock.StationAttributesId)
                    command.Parameters.AddWithValue("@Name", clock.Name)
                    command.Parameters.AddWithValue("@ClockData", clock.ClockData)
                    Await command.ExecuteNonQueryAsync()
                End Using
                Return True
            Catch ex As SqlException
                ReportError("writing a clock", ex, silentMode)
                Return False
            End Try
        End Function
    End Class
End Namespace
