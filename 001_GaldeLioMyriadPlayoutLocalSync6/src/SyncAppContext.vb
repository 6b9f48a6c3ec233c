' Holds process-wide state for the sync application in one shared instance: profile name,
' command-line options, settings, directory database, UI dispatcher and main window, and the sync
' engine. Notify sends toast messages through the main window, and CloseContextAsync clears the
' stored references and then closes the database. SyncNotifyEventArgs carries notification text
' and a show flag.
Option Strict On
Option Explicit On
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.Directory6

Public Class SyncAppContext
    ''' <summary>
    ''' The single instance is created when the type initializes, and the property is settable, so
    ''' callers can replace it.
    ''' </summary>
    Public Shared Property Current As New SyncAppContext
    Public Property ProfileName As String = "Profile1"
    Public Property CommandLineArgs() As String()
    Public Property CommandLineSilent As Boolean
    Public Property SharedSettings As SharedSettings
    Public Property PlayoutSettings As PlayoutSettingsCore

    Public Property DirectoryDatabase As DirectoryDatabase


    Public Property LoggingBasePath As String

    Public Property Dispatcher As System.Windows.Threading.Dispatcher
    Public Property ApplicationInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
    Public Property MainWindow As Windows.Window

    Public Property SyncEngine As SyncEngine
    Public Property AppName As String

    Public Property DidHaveSettingsFile As Boolean
    Public Property DidHaveLastSyncDate As Boolean

    Public Property MeshGuid As Guid


    Public Sub Notify(text As String, icon As ToastIconTypeEnum, show As Boolean)
        ' If MainWindow is Nothing or does not implement IToaster, Notify does nothing.
        Dim itaster = TryCast(MainWindow, IToaster)
        If itaster IsNot Nothing Then
            If show Then
                itaster.ShowToast(AppName, text, icon)
            Else
                itaster.HideToast()
            End If
        End If
    End Sub

    Public Async Function CloseContextAsync() As Task
        ' This sets the profile name to Nothing rather than back to "Profile1".
        ProfileName = Nothing
        CommandLineArgs = Nothing
        ' Assigning Nothing to a Boolean sets it to False.
        CommandLineSilent = Nothing
        SharedSettings = Nothing
        PlayoutSettings = Nothing
        LoggingBasePath = Nothing
        Dispatcher = Nothing
        ApplicationInfo = Nothing
        MainWindow = Nothing
        SyncEngine = Nothing
        ' DirectoryDatabase is the only property not cleared here, so it still holds the closed
        ' database afterwards.
        If DirectoryDatabase IsNot Nothing Then
            Await DirectoryDatabase.CloseDatabaseAsync(True)
        End If

    End Function
End Class

Public Class SyncNotifyEventArgs
    Inherits System.EventArgs
    Public Property ShowNotification As Boolean

    Public Property Text As String

    Public Sub New(text As String, showNotification As Boolean)
        Me.Text = text
        Me.ShowNotification = showNotification
    End Sub
End Class
