Imports System.Windows

Namespace GaldeLio.MyriadDatabaseCore6.UI.Schedule
    ''' <summary>The window a schedule clock is edited in; this database keeps no clocks, so none is opened here.</summary>
    Public Class EditClockWindow
        Inherits Window
    End Class
End Namespace
