Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>
    ''' The setup wizard's pages, in the order its page list shows them. The wizard's files name some
    ''' pages twice (by their place and by their content); each second name stands for the same page.
    ''' </summary>
    Public Enum SetupWizardPageEnum
        Welcome
        QuickSetupDesktopLicense
        OptOutOfMetrics
        ImportDBOptionsV4Settings
        DatabaseLocationChooseFileLocationForNewFiles
        DatabaseLocationChooseFileLocationForNewFilesThisMachine
        ChooseStationDatabaseName
        StationDatabaseSummary
        MusicSchedulingMethod
        MyriadPlayoutScheduleWithMyriadPlayoutOP
        MyriadPlayoutScheduleWithThirdPartyOP
        ChooseStationExportSettings
        ReadCategorisationPleaseWait
        DatabasePasswordProtection
        CreatingDatabase
        SetupFailedPage
        SelectCurrentlySetupDatabase
        CurrentlySetupDatabaseAlreadyChanged

        ''' <summary>The first page: the licence is read on entering it.</summary>
        Entry = Welcome
        LicenseAgreementPage = Welcome
        ''' <summary>Where evaluation use goes on: the page Next leads to from the licence page.</summary>
        Database = OptOutOfMetrics
        ''' <summary>The quick setup's location page, where the database server is detected.</summary>
        DatabaseOptionsPage = DatabaseLocationChooseFileLocationForNewFiles
        StationNamePage = ChooseStationDatabaseName
        ''' <summary>The summary page sets up the new database and station.</summary>
        DatabaseSetupPage = StationDatabaseSummary
        ''' <summary>The scheduling page depends on the station enabler read on entering it.</summary>
        StationEnablerPage = MusicSchedulingMethod
        FinishedPage = SelectCurrentlySetupDatabase
        SetupCompletePage = SelectCurrentlySetupDatabase
        SetupExitPage = CurrentlySetupDatabaseAlreadyChanged
    End Enum

    ''' <summary>Where a page stands in the wizard's page list.</summary>
    Public Enum SetupWizardPageStatusEnum
        NotVisited
        Current
        Visited
    End Enum

    Public Enum SetupWizardSetupTypeEnum
        Unknown
        Quick
        Normal
        Import
        QuickSetup = Quick
        ChooseDatabaseSettings = Normal
        ImportFromMyriadV4 = Import
    End Enum

    ''' <summary>Where a new database's song categories come from.</summary>
    Public Enum SetupWizardCategorisationSourceEnum
        UseDefaultCategories
        ImportFromExistingMyriadDatabase
        Music1Database
        ImportFromNaturalMusic
        NaturalMusic = ImportFromNaturalMusic
    End Enum
End Namespace
