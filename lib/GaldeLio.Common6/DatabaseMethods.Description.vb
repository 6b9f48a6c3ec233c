Imports System.Data.SqlClient

Namespace GaldeLio.Common6
    Partial Public Module DatabaseMethods
        ''' <summary>Keeps the database's description in its Settings table (setting Database.Description; stationId 0 is the database's own).</summary>
        Public Async Function SetDatabaseDescriptionAsync(connection As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum, stationId As Integer, description As String) As Task(Of Boolean)
            ' The connection must already be open. The UPDATE runs first, and a @@ROWCOUNT of 0
            ' means no row had the name, so the INSERT adds one.
            Using command As New SqlCommand("UPDATE Settings SET SettingValue = @Description WHERE SettingName = @Name; IF @@ROWCOUNT = 0 INSERT INTO Settings (SettingName, SettingValue) VALUES (@Name, @Description)", connection)
                ' For example, stationId 3 gives "Database.Description@3".
                command.Parameters.AddWithValue("@Name", If(stationId = 0, "Database.Description", $"Database.Description@{stationId}"))
                command.Parameters.AddWithValue("@Description", If(description, ""))
                ' The result is True when either statement changed a row.
                Return Await command.ExecuteNonQueryAsync() > 0
            End Using
        End Function
    End Module
End Namespace
