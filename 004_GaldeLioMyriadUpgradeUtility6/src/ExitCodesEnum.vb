''' <summary>The exit codes of a start that stopped before the main window (0: started).</summary>
Public Enum ExitCodesEnum
    Ok = 0
    NoProfileSelected = 1
    FailedCreateDirectory = 12
    NoDatabaseSelected = 52
    DatabaseNotConfiguredForPlayout = 53
    FailedOpenMyriadDatabase = 59
    FailedGetRegisterLocationId = 81
End Enum
