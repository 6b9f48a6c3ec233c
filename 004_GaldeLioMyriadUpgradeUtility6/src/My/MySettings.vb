Imports System.Configuration

Namespace My
    ''' <summary>The user's settings, kept between runs (My.Settings).</summary>
    Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        ''' <summary>
        ''' One shared instance, wrapped by Synchronized so that it can be used from more than one
        ''' thread.
        ''' </summary>
        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)

        <UserScopedSetting, DefaultSettingValue("")>
        Public Property LastProfile As String
            Get
                ' Each setting is read and written by name through the indexer, and NameOf keeps
                ' the name in step with the property.
                Return CStr(Me(NameOf(LastProfile)))
            End Get
            Set(value As String)
                ' Changes the value in memory only; it is kept between runs once the settings are
                ' saved.
                Me(NameOf(LastProfile)) = value
            End Set
        End Property

        ''' <summary>
        ''' Like LastProfile, remembered between runs so the last choice can be offered again.
        ''' </summary>
        <UserScopedSetting, DefaultSettingValue("")>
        Public Property LastDatabase As String
            Get
                Return CStr(Me(NameOf(LastDatabase)))
            End Get
            Set(value As String)
                Me(NameOf(LastDatabase)) = value
            End Set
        End Property

        ''' <summary>
        ''' Starts True for a user with no saved value, and only becomes False when code sets it.
        ''' </summary>
        <UserScopedSetting, DefaultSettingValue("True")>
        Public Property UpgradeRequired As Boolean
            Get
                Return CBool(Me(NameOf(UpgradeRequired)))
            End Get
            Set(value As Boolean)
                Me(NameOf(UpgradeRequired)) = value
            End Set
        End Property

        ''' <summary>
        ''' The default is an early fixed moment, so any real date stored later compares as newer.
        ''' </summary>
        <UserScopedSetting, DefaultSettingValue("2000-01-01T00:00:00")>
        Public Property LastVersionInformationDateUtc As Date
            Get
                ' CDate turns the stored value back into a Date.
                Return CDate(Me(NameOf(LastVersionInformationDateUtc)))
            End Get
            Set(value As Date)
                Me(NameOf(LastVersionInformationDateUtc)) = value
            End Set
        End Property

        ''' <summary>The last mAirList import: its database file and mappings, as JSON.</summary>
        <UserScopedSetting, DefaultSettingValue("")>
        Public Property mAirListSettings As String
            Get
                ' Only the JSON text is stored here; turning it into the mAirList settings and
                ' back is left to the callers.
                Return CStr(Me(NameOf(mAirListSettings)))
            End Get
            Set(value As String)
                Me(NameOf(mAirListSettings)) = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as a DaletSourceTypeEnum member; with no saved value it is MsSqlServer.
        ''' </summary>
        <UserScopedSetting, DefaultSettingValue("MsSqlServer")>
        Public Property DaletSourceType As DaletSourceTypeEnum
            Get
                Return CType(Me(NameOf(DaletSourceType)), DaletSourceTypeEnum)
            End Get
            Set(value As DaletSourceTypeEnum)
                Me(NameOf(DaletSourceType)) = value
            End Set
        End Property

        ''' <summary>
        ''' Each Dalet source type has its own connection string, so switching DaletSourceType keeps
        ''' both strings.
        ''' </summary>
        <UserScopedSetting, DefaultSettingValue("")>
        Public Property DaletMsSqlConnectionString As String
            Get
                Return CStr(Me(NameOf(DaletMsSqlConnectionString)))
            End Get
            Set(value As String)
                Me(NameOf(DaletMsSqlConnectionString)) = value
            End Set
        End Property

        ''' <summary>
        ''' The SQL Server database name is kept apart from its connection string, with Galaxy when
        ''' nothing is saved.
        ''' </summary>
        <UserScopedSetting, DefaultSettingValue("Galaxy")>
        Public Property DaletMsSqlDatabaseName As String
            Get
                Return CStr(Me(NameOf(DaletMsSqlDatabaseName)))
            End Get
            Set(value As String)
                Me(NameOf(DaletMsSqlDatabaseName)) = value
            End Set
        End Property

        ''' <summary>
        ''' Used for the SqlAnywhere source type; the SQL Server string above is kept separately.
        ''' </summary>
        <UserScopedSetting, DefaultSettingValue("")>
        Public Property DaletSqlAnywhereConnectionString As String
            Get
                Return CStr(Me(NameOf(DaletSqlAnywhereConnectionString)))
            End Get
            Set(value As String)
                Me(NameOf(DaletSqlAnywhereConnectionString)) = value
            End Set
        End Property

        ''' <summary>
        ''' The RCS Selector connection string and database name are kept as two settings, like the
        ''' Dalet SQL Server pair.
        ''' </summary>
        <UserScopedSetting, DefaultSettingValue("")>
        Public Property RcsSelectorSqlConnectionString As String
            Get
                Return CStr(Me(NameOf(RcsSelectorSqlConnectionString)))
            End Get
            Set(value As String)
                Me(NameOf(RcsSelectorSqlConnectionString)) = value
            End Set
        End Property

        <UserScopedSetting, DefaultSettingValue("")>
        Public Property RcsSelectorSqlDatabaseName As String
            Get
                Return CStr(Me(NameOf(RcsSelectorSqlDatabaseName)))
            End Get
            Set(value As String)
                Me(NameOf(RcsSelectorSqlDatabaseName)) = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' HideModuleName lets callers write My.Settings without naming the module.
    ''' </summary>
    <HideModuleName>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                ' Every access returns the same shared instance.
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
