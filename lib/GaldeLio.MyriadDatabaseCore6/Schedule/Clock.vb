Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6.Schedule
    ''' <summary>A schedule clock of a station (table Clocks): its name and what it holds, kept as it was written.</summary>
    Public Class Clock
        Public Property ClockId As Integer
        Public Property StationAttributesId As Integer
        Public Property Name As String = ""
        ''' <summary>
        ''' Kept exactly as written; ReadClocksAsync leaves it empty, and only ReadClockAsync fills
        ''' it.
        ''' </summary>
        Public Property ClockData As String = ""
    End Class

    ''' <summary>Which clock a station plays in an hour of the week (table ClockAssignments): DayOfWeek from Sunday (0), Hour from 0.</summary>
    Public Class ClockAssignment
        ''' <summary>
        ''' Stored as its integer value, 0 for Sunday up to 6 for Saturday.
        ''' </summary>
        Public Property DayOfWeek As DayOfWeek
        Public Property Hour As Integer
        ''' <summary>
        ''' The ClockId of a Clock, as read by ReadClockAsync.
        ''' </summary>
        Public Property ClockId As Integer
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
                        ' No row gives Nothing, the same value a failed read returns, so callers
                        ' cannot tell the two apart.
                        If Not Await reader.ReadAsync() Then Return Nothing
                        ' A NULL ClockData is read as an empty string.
                        Return New Schedule.Clock With {.ClockId = clockId, .StationAttributesId = reader.GetInt32(0), .Name = reader.GetString(1), .ClockData = If(reader.IsDBNull(2), "", reader.GetString(2))}
                    End Using
                End Using
            Catch ex As SqlException
                ReportError("reading a clock", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Only SqlException is caught; other exceptions reach the caller.
        ''' </summary>
        Public Async Function WriteClockAsync(clock As Schedule.Clock, silentMode As Boolean) As Task(Of Boolean)
            Try
                ' Updates the row of that ClockId and inserts one only when the update touched no
                ' row; the caller supplies the id, the database does not generate it.
                Using connection = Await _Database.GetConnectionAsync(), command As New SqlCommand("UPDATE Clocks SET StationAttributesId = @StationAttributesId, Name = @Name, ClockData = @ClockData WHERE ClockId = @ClockId; " &
                                                                                                   "IF @@ROWCOUNT = 0 INSERT INTO Clocks (ClockId, StationAttributesId, Name, ClockData) VALUES (@ClockId, @StationAttributesId, @Name, @ClockData)", connection)
                    command.Parameters.AddWithValue("@ClockId", clock.ClockId)
                    command.Parameters.AddWithValue("@StationAttributesId", clock.StationAttributesId)
                    command.Parameters.AddWithValue("@Name", clock.Name)
                    command.Parameters.AddWithValue("@ClockData", clock.ClockData)
                    Await command.ExecuteNonQueryAsync()
                End Using
                ' True once the update or insert has run.
                Return True
            Catch ex As SqlException
                ReportError("writing a clock", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>The clocks of the station attributes (ids and names); Nothing, reported unless silent, when they can't be read.</summary>
        Public Async Function ReadClocksAsync(stationAttributesId As Integer, silentMode As Boolean) As Task(Of List(Of Schedule.Clock))
            ' The list comes back empty, not Nothing, when the station attributes have no clocks.
            Try
                Dim clocks As New List(Of Schedule.Clock)
                ' Only ids and names are read, sorted by name; read a clock with ReadClockAsync to
                ' get its ClockData.
                Using connection = Await _Database.GetConnectionAsync(), command As New SqlCommand("SELECT ClockId, Name FROM Clocks WHERE StationAttributesId = @StationAttributesId ORDER BY Name", connection)
                    command.Parameters.AddWithValue("@StationAttributesId", stationAttributesId)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            ' The caller's stationAttributesId is copied in, since the query does
                            ' not select it.
                            clocks.Add(New Schedule.Clock With {.ClockId = reader.GetInt32(0), .StationAttributesId = stationAttributesId, .Name = reader.GetString(1)})
                        End While
                    End Using
                End Using
                Return clocks
            Catch ex As SqlException
                ReportError("reading the clocks", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>The station's clock assignments; Nothing, reported unless silent, when they can't be read.</summary>
        Public Async Function ReadClockAssignmentsAsync(stationId As Integer, silentMode As Boolean) As Task(Of List(Of Schedule.ClockAssignment))
            Try
                Dim assignments As New List(Of Schedule.ClockAssignment)
                ' Sorted by day, then hour: Sunday at 23 comes before Monday at 0.
                Using connection = Await _Database.GetConnectionAsync(), command As New SqlCommand("SELECT DayOfWeek, Hour, ClockId FROM ClockAssignments WHERE StationId = @StationId ORDER BY DayOfWeek, Hour", connection)
                    command.Parameters.AddWithValue("@StationId", stationId)
                    Using reader = Await command.ExecuteReaderAsync()
                        While Await reader.ReadAsync()
                            ' The stored integer becomes a DayOfWeek, so 1 reads back as Monday.
                            assignments.Add(New Schedule.ClockAssignment With {.DayOfWeek = CType(reader.GetInt32(0), DayOfWeek), .Hour = reader.GetInt32(1), .ClockId = reader.GetInt32(2)})
                        End While
                    End Using
                End Using
                ' An empty list, not Nothing, when the station has no assignments.
                Return assignments
            Catch ex As SqlException
                ReportError("reading the clock assignments", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>Replaces the station's clock assignments with these.</summary>
        Public Async Function WriteClockAssignmentsAsync(stationId As Integer, assignments As IEnumerable(Of Schedule.ClockAssignment), silentMode As Boolean) As Task(Of Boolean)
            ' Every assignment of the station is replaced, so passing an empty list clears them
            ' all.
            Try
                ' The delete and the inserts commit together; an exception before Commit disposes
                ' the transaction uncommitted, which rolls it back and keeps the old assignments.
                Using connection = Await _Database.GetConnectionAsync(), transaction = connection.BeginTransaction()
                    Using command As New SqlCommand("DELETE FROM ClockAssignments WHERE StationId = @StationId", connection, transaction)
                        command.Parameters.AddWithValue("@StationId", stationId)
                        Await command.ExecuteNonQueryAsync()
                    End Using
                    For Each assignment In assignments
                        ' Each assignment is inserted as given, under the station passed in.
                        Using command As New SqlCommand("INSERT INTO ClockAssignments (StationId, DayOfWeek, Hour, ClockId) VALUES (@StationId, @DayOfWeek, @Hour, @ClockId)", connection, transaction)
                            command.Parameters.AddWithValue("@StationId", stationId)
                            command.Parameters.AddWithValue("@DayOfWeek", CInt(assignment.DayOfWeek))
                            command.Parameters.AddWithValue("@Hour", assignment.Hour)
                            command.Parameters.AddWithValue("@ClockId", assignment.ClockId)
                            Await command.ExecuteNonQueryAsync()
                        End Using
                    Next
                    ' Nothing is visible to other readers until this commit.
                    transaction.Commit()
                End Using
                Return True
            Catch ex As SqlException
                ' Only SqlException is caught and turned into False; other exceptions reach the
                ' caller.
                ReportError("writing the clock assignments", ex, silentMode)
                Return False
            End Try
        End Function
    End Class
End Namespace
