' Extends the WPF application class with enumerations naming why a login, logout or station close
' happens.
Partial Public Class Application
    Inherits System.Windows.Application

    Friend Enum LoginReasonEnum
        Startup
        PostLogout
        MainMenuLogin
        MainWindowButtonClick
        RemoveSvcCall
        ''' <summary>
        ''' Shares Startup's value of 0, so a comparison cannot tell an automatic start from a
        ''' normal startup.
        ''' </summary>
        AutoStartup = Startup
    End Enum

    Friend Enum LogoutReasonEnum
        Shutdown
        MainMenuLogout
    End Enum

    Friend Enum CloseStationReasonEnum
        Shutdown
        MainMenuCloseStation
        Command
        ChangingStation
        UserLogout
        StationNotFound
    End Enum

End Class
