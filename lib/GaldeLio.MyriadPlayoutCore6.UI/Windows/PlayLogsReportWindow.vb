Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The report of what the stations played.</summary>
    Public Class PlayLogsReportWindow
        Inherits Window

        Public ReadOnly Property MyriadDatabase As MyriadDatabase

        Sub New(database As MyriadDatabase)
            MyriadDatabase = database
        End Sub
    End Class
End Namespace
