Imports System.Windows
Imports GaldeLio.Directory6

Namespace GaldeLio.MyriadDatabaseCore6.UI
    ''' <summary>The window the database's scheduled tasks are edited in; the library keeps no scheduled tasks here, so it opens empty.</summary>
    Public Class EditScheduledMyriadTasksWindow
        Inherits Window

        Public ReadOnly Property Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase, user As MyriadUser, directoryDatabase As DirectoryDatabase)
            Me.Database = database
            Title = "Scheduled Tasks"
            Width = 700
            Height = 500
        End Sub
    End Class
End Namespace
