Imports System.Windows

Namespace GaldeLio.MyriadDatabaseCore6.UI.Reports
    ''' <summary>A window a report of the database is shown in.</summary>
    Public Class ReportWindow
        Inherits Window
    End Class
End Namespace
