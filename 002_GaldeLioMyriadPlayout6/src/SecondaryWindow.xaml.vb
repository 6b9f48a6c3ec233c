Imports System.Windows.Controls
Imports GaldeLio.MyriadDatabaseCore6

''' <summary>
''' The window of each further screen. The layout manager fills its grid with that screen of the
''' layout; the main window drives the layout, so this window only keeps the database and user.
''' </summary>
Partial Public Class SecondaryWindow
    Implements IMainWindowBasic

    Public Property MyriadDatabase As MyriadDatabase
    Public Property CurrentUser As MyriadUser

    Public ReadOnly Property ContainingPanel As Panel Implements IMainWindowBasic.ContainingPanel
        Get
            Return MainGrid
        End Get
    End Property

    Public ReadOnly Property LayoutManager As Layouts.LayoutManager Implements IMainWindowBasic.LayoutManager
        Get
            Return My.Application.LayoutManager
        End Get
    End Property

    Public Sub SetupWindow() Implements IMainWindowBasic.SetupWindow
        Title = GetApplicationTitle()
    End Sub

    Public Sub ProcessUserLogin(newUser As MyriadUser) Implements IMainWindowBasic.ProcessUserLogin
        CurrentUser = newUser
    End Sub

    Public Sub ProcessUserLoggingOut(loggingOutUser As MyriadUser) Implements IMainWindowBasic.ProcessUserLoggingOut
    End Sub

    Public Sub ProcessUserLoggedOut() Implements IMainWindowBasic.ProcessUserLoggedOut
        CurrentUser = Nothing
    End Sub
End Class
