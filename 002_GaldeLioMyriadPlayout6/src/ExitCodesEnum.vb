''' <summary>
''' How the start ended: Success, or the step that stopped it. The program exits with this code
''' (99 and 95 are the exits for a second copy and a full system disk).
''' </summary>
Public Enum ExitCodesEnum
    Success = 0
    Unlicensed = 1
    ProfileError = 2
    SetupWizardCancelled = 3
    SettingsError = 4
    PlayoutSettingsError = 5
    MediaEngineError = 6
    DirectoryDatabaseError = 7
    NoDatabaseSelected = 8
    DatabaseOpenError = 9
    DatabaseNotForMyriadPlayout = 10
    RegisterLocationError = 11
End Enum
