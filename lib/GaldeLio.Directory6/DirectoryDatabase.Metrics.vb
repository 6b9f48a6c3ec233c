Imports GaldeLio.Common6

Namespace GaldeLio.Directory6
    Partial Public Class DirectoryDatabase
        ''' <summary>Sends the directory's size (login contacts) to the metrics.</summary>
        Public Async Function SendDatabaseStatisticsAsync(properties As Dictionary(Of String, String), silentMode As Boolean) As Task
            ' ReadNumberLoginEnabledContactsAsync returns 0 on a SQL error, so a logged count of 0
            ' may also mean the read failed.
            Append($"Metrics Directory contacts={Await ReadNumberLoginEnabledContactsAsync(True, silentMode)}", DebugMode.Trace)
        End Function

        ''' <summary>Sends the directory's settings to the metrics.</summary>
        Public Sub SendMetrics(force As Boolean, properties As Dictionary(Of String, String))
            ' Nothing is written until the settings have been loaded by OpenDefaultDatabaseAsync
            ' or WriteSettings.
            If DirectorySettings Is Nothing Then Return
            Append($"Metrics Directory MFA={DirectorySettings.IsMFAEnabled} autoAddUsers={DirectorySettings.AutomaticallyAddUsers}", DebugMode.Trace)
        End Sub
    End Class
End Namespace
