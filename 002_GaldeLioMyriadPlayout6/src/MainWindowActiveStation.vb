' Holds the station context for a single window, pairing a settable ActiveStationInfo with the
' commands that window binds to. The command properties take this class as their parameter type,
' so a handler can receive the window's station as the command parameter. Feature flags and the
' timing command are read live on each access instead of being stored, so they follow whatever
' application or station is current.
Imports System.Runtime.InteropServices.Marshal
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports Prism.Commands
Imports Prism.Regions
Imports GaldeLio.Publishing6
Imports NAudio.Utils
Imports Newtonsoft.Json.Linq
Imports Prism.Services
Imports System.Windows
Imports Newtonsoft.Json
Imports GaldeLio.MyriadMediaEditorCore6.UI
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Publishing6.UI
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.Multimedia6

    
Public Class MainWindowActiveStation
    Public ReadOnly Property AllowedFeatures As Application.AllowedFeaturesClass
        Get
            ' The null-conditional returns Nothing when My.Application is unavailable, so callers
            ' must handle a missing feature set.
            Return My.Application?.AllowedFeatures
        End Get
    End Property
    ''' <summary>
    ''' This is a thin wrapper for the inbuilt ActiveStationInfo so tokens can be properly used per window
    ''' </summary>
    Public Property ActiveStationInfo As ActiveStationInfo
    ''' <summary>
    ''' These auto-properties have no initializer here, so each stays Nothing until some caller
    ''' assigns a command.
    ''' </summary>
    Property EditAutoPlayerScheduleCommand As DelegateCommand(Of MainWindowActiveStation)
    Property EditClockAssignmentsCommand As DelegateCommand(Of MainWindowActiveStation)
    Property EditStationRulesCommand As DelegateCommand(Of MainWindowActiveStation)
    Property EditStationStationSettingsCommand As DelegateCommand(Of MainWindowActiveStation)
    Property EditDatabaseAttributesCommand As DelegateCommand(Of MainWindowActiveStation)
    Property ReloadStationSettingsCommand As DelegateCommand(Of MainWindowActiveStation)
    Property ReplicateCommand As DelegateCommand(Of MainWindowActiveStation)
    Property BrowseRemoteMediaCommand As DelegateCommand(Of MainWindowActiveStation)
    Property SetStationNowPlayingCommand As DelegateCommand(Of MainWindowActiveStation)
    Property ShowSongCategoryDecksCommand As DelegateCommand(Of MainWindowActiveStation)
    Property ShowLinkCategoryDecksCommand As DelegateCommand(Of MainWindowActiveStation)
    Property DisplayAdvertManagementCommand As DelegateCommand(Of MainWindowActiveStation)
    Property ShowItemHistoriesCommand As DelegateCommand(Of MainWindowActiveStation)
    Property ImportAdvertLogsCommand As DelegateCommand(Of MainWindowActiveStation)
    Public ReadOnly Property RecalculateTimingCommand As DelegateCommand
        Get
            ' Returns Nothing if either ActiveStationInfo or its Qae is Nothing, and replacing
            ' ActiveStationInfo changes which command is returned.
            Return ActiveStationInfo?.Qae?.RecalculateTimingCommand
        End Get
    End Property
    Public Overrides Function ToString() As String
        ' Without a station, the base type's default text is used instead.
        If ActiveStationInfo Is Nothing Then
            Return MyBase.ToString()
        Else
            Return ActiveStationInfo.ToString()
        End If
    End Function
End Class
