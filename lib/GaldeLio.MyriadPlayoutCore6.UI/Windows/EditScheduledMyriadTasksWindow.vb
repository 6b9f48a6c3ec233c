Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>The tasks the database schedules for Myriad, edited by the user.</summary>
    Public Class EditScheduledMyriadTasksWindow
        Inherits Window

        Public ReadOnly Property MyriadDatabase As MyriadDatabase
        Public ReadOnly Property CurrentUser As MyriadUser
        Public ReadOnly Property DirectoryDatabase As DirectoryDatabase

        Sub New(database As MyriadDatabase, user As MyriadUser, directoryDatabase As DirectoryDatabase)
            MyriadDatabase = database
            CurrentUser = user
            Me.DirectoryDatabase = directoryDatabase
        End Sub
    End Class
End Namespace
