Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Database work shared by the Myriad programs.</summary>
    Public NotInheritable Class DbCoreShared
        Private Sub New()
        End Sub

        ''' <summary>Writes the settings to the database's Settings table.</summary>
        Public Shared Function WriteDatabaseSettingsAsync(database As MyriadDatabase, settings As DatabaseSettingsClass) As Task(Of Boolean)
            Return database.WriteDatabaseSettingsAsync(settings)
        End Function
    End Class
End Namespace
