Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Database work shared by the Myriad programs.</summary>
    Partial Public NotInheritable Class DbCoreShared
        Private Sub New()
        End Sub

        ''' <summary>Writes the settings to the database's Settings table.</summary>
        Public Shared Async Function WriteDatabaseSettingsAsync(database As MyriadDatabase, settings As DatabaseSettings) As Task(Of BooleanResult)
            Try
                Return New BooleanResult(Await database.WriteDatabaseSettingsAsync(settings))
            Catch ex As SqlClient.SqlException
                ReportError("writing the database settings", ex, True)
                Return New BooleanResult(False, ex)
            End Try
        End Function
    End Class
End Namespace
