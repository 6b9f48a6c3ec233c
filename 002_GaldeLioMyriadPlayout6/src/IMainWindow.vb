' Declares the contracts a main window must expose, in two layers. The basic layer covers window
' setup, the layout manager and user login and logout notifications. The full layer adds database,
' directory, current-user and window-watcher access, plus notifications as stations open and
' close.
Imports System.Windows.Controls
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.HardCoreClient6
Imports System.Threading.Timer
Imports GaldeLio.Directory6
Imports GaldeLio.Common6.Metrics

Public Interface IMainWindowBasic
    Inherits Common6.API.IMainWindowBasic

    ReadOnly Property LayoutManager As Layouts.LayoutManager

    Sub SetupWindow()
    Sub ProcessUserLogin(newUser As MyriadUser)
    Sub ProcessUserLoggingOut(loggingOutUser As MyriadUser)
    Sub ProcessUserLoggedOut()

End Interface

Public Interface IMainWindow
    Inherits IMainWindowBasic


    ''' <summary>
    ''' The database is the only settable member here; every other property is read-only.
    ''' </summary>
    Property MyriadDatabase As MyriadDatabase

    ReadOnly Property DirectoryDatabase As DirectoryDatabase
    ReadOnly Property CurrentUser As MyriadUser

    ReadOnly Property WindowWatcher As WindowWatcher

    ''' <summary>
    ''' Station shutdown arrives in two calls: the closing call still gets the station info, while
    ''' the closed call gets only its id.
    ''' </summary>
    Sub ProcessStationOpened(station As ActiveStationInfo)
    Sub ProcessStationClosing(closingStation As ActiveStationInfo)
    Sub ProcessStationClosed(stationId As Integer)

End Interface
