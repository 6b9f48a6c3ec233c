Imports System.ComponentModel
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Events
Imports GaldeLio.Common6.Licensing
Imports GaldeLio.Common6.UI
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Programs
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.ViewModels
Imports GaldeLio.Publishing6
Imports System.Windows
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports GaldeLio.MyriadDatabaseCore6.ILink
Imports GaldeLio.MyriadDatabaseCore6.MediaLibrary
Imports GaldeLio.MyriadPlayoutCore6.UI.PlayoutCoreUIShared
Imports GaldeLio.Common6.UI.TelerikMethods
Imports System.Windows.Interop
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports System.Drawing
Imports GaldeLio.MyriadMediaEngineCore6.Media
Imports NetSparkleUpdater
Imports NetSparkleUpdater.Enums
Imports NetSparkleUpdater.UI.WPF
Imports System.Reflection
Imports GaldeLio.Common6.Updates
Imports GaldeLio.Common6.Extensions
Imports Microsoft.Win32
Imports NetSparkleUpdater.Configurations
Imports GaldeLio.MyriadDatabaseCore6.UI

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback
    Implements INotifyPropertyChanged

#Region "Controls"

    ''' <summary>
    ''' Pauses only when the loaded item has a known length and the player is currently Playing;
    ''' live sources without a length, or a missing player, state or item, leave the call doing
    ''' nothing.
    ''' </summary>
    Private Async Sub MediaPlayerPause(ByVal player As MediaPlayerBase)
        'Check if duration is known. If not we are live and can not reliably Pause.
        If player IsNot Nothing AndAlso player.State IsNot Nothing AndAlso
            player.State.MediaItem IsNot Nothing AndAlso player.State.MediaItem.HasLength AndAlso
            player.State.Status <> MediaPlayerState.StatusEnum.Unknown AndAlso
            player.State.Status = MediaPlayerState.StatusEnum.Playing _
            Then
            Await player.PauseAsync(1)
        End If
    End Sub

    ''' <summary>
    ''' Re-cues any item with a known length whose status is neither Unknown nor Error, so unlike
    ''' pause it also acts on stopped or paused players.
    ''' </summary>
    Private Async Sub MediaPlayerReCue(ByVal player As MediaPlayerBase)
        'Check if duration is known. If not we are live and can not reliably ReCue.
        If player IsNot Nothing AndAlso player.State IsNot Nothing AndAlso player.State.MediaItem IsNot Nothing AndAlso
            player.State.MediaItem.HasLength AndAlso player.State.Status <> MediaPlayerState.StatusEnum.Unknown AndAlso
            player.State.Status <> MediaPlayerState.StatusEnum.Error Then
            Await player.ReCueAsync(1)
        End If
    End Sub

    ''' <summary>
    ''' Closes a player that has an item with a known length and a status other than Unknown or
    ''' None. When a user is logged in, their status value is 4096 and their
    ''' PreventRunningMediaBeingClosed preference is on, the close is skipped; with no current user
    ''' the preference is never consulted.
    ''' </summary>
    Private Async Sub MediaPlayerClose(ByVal player As MediaPlayerBase)
        'Check if player is open and if it has duration
        If player IsNot Nothing AndAlso player.State IsNot Nothing AndAlso player.State.MediaItem IsNot Nothing AndAlso
            player.State.MediaItem.HasLength AndAlso player.State.Status <> MediaPlayerState.StatusEnum.Unknown AndAlso
            player.State.Status <> MediaPlayerState.StatusEnum.None AndAlso (
            CurrentUser Is Nothing OrElse CType(player.State.Status, Integer) <> 4096 OrElse Not CurrentUser.Preferences.Players.PreventRunningMediaBeingClosed) _
           Then
            Await player.CloseAsync(1)
        End If
    End Sub
#End Region

#Region "Browse For Library Item"

    Public Async Function BrowseForLibraryItemAsync(parentElement As FrameworkElement, databaseBasic As MyriadDatabaseBase, currentUser As MyriadUser, mediaEngine As MediaEngine, params As BrowseForLibraryItemParams) As Task(Of MediaItem)
        ' Passes Me as the callback and Nothing for two other arguments, so the result comes
        ' straight from the shared browser.
        Return Await PlayoutCoreUIShared.BrowseForLibraryItemAsync(parentElement, databaseBasic, currentUser, mediaEngine, Nothing, Me, Nothing, params)
    End Function
#End Region

    Public Async Function ImportFilesAsync(e As IViewTileEditable.ImportFilesEventArgs, overwriteExisting As Boolean) As Task(Of Boolean)
        ' The whole import, including overwrite handling, is done by the shared desktop helper,
        ' whose result is returned unchanged.
        Return Await DesktopAppShared.ImportFilesAsync(e, overwriteExisting)
    End Function

#Region "Updates"
    ''' <summary>
    ''' Rebuilds the updater from the saved update settings, may run a one-off track detection and a
    ''' daily quiet check, and writes the profile back only if a setting changed.
    ''' </summary>
    Friend Async Function SetupUpdateHandlerAsync() As Task
        ' Disposing the previous updater first means repeated calls never leave two instances
        ' checking at once.
        If SparkleHandler IsNot Nothing Then
            SparkleHandler.Dispose()
            SparkleHandler = Nothing
        End If

        Dim updates = CType(PlayoutSettings, PlayoutSettingsCore).Updates
        Dim settingsDirty As Boolean

        ' First-time defaults are enabled and monthly. The legacy setting can then override them:
        ' Daily gives daily checks and Never disables updates. Either way the profile must be
        ' saved at the end.
        If Not updates.IsSettingsConfigured Then
            updates.Settings.IsEnabled = True
            updates.Settings.CheckFrequency = CheckFrequencyEnum.Monthly
            Dim legacyUpdateSource = PlayoutSettingsCore.GetLegacyUpdateSource()
            If legacyUpdateSource = PlayoutSettingsCore.LegacySoftwareUpdatesSourceEnum.Daily Then
                updates.Settings.CheckFrequency = CheckFrequencyEnum.Daily
            ElseIf legacyUpdateSource = PlayoutSettingsCore.LegacySoftwareUpdatesSourceEnum.Never Then
                updates.Settings.IsEnabled = False
            End If
            settingsDirty = True
        End If

        ' When updates are disabled, SparkleHandler stays Nothing after this method.
        If updates.Settings.IsEnabled Then
            Try
                Dim appCastUrl = updates.Settings.GetAppCastUrl("00000000-0000-0000-0000-000000000000")
                SparkleHandler =
                    New SparkleUpdater(appCastUrl,
                                   New NetSparkleUpdater.SignatureVerifiers.DSAChecker(SecurityMode.UseIfPossible)) With {
                    .Configuration = New SparkleBRRegistryConfiguration(Nothing)}
                ' The entry assembly's own icon decorates the update windows; Using disposes the
                ' GDI icon once it has been converted to an image source.
                Using icon = Drawing.Icon.ExtractAssociatedIcon(Assembly.GetEntryAssembly.ManifestModule.FullyQualifiedName)
                    Dim UIFactory = New UIFactory(icon.ToImageSource)
                    If TelerikMethods.Current.IsDarkTheme Then UIFactory.ProcessWindowAfterInit = AddressOf DarkThemeWindowHandler
                    SparkleHandler.UIFactory = UIFactory
                End Using
                ' Update UI is not forced onto the main thread, and downloads use TLS 1.2.
                SparkleHandler.ShowsUIOnMainThread = False
                SparkleHandler.SecurityProtocolType = Net.SecurityProtocolType.Tls12

                ' A silent command-line start skips every network check below.
                If Not CmdLineSilent Then
                    'Only run the version check on the first run or if the update settings are not configured
                    If (
                        IsFirstRun Or
                        Not updates.IsSettingsConfigured
                    ) Then
                        'If the user is running a test version - look in the appcast for it, and if it is there - update the update track setting.
                        updates.Settings.IncludeAlpha = True
                        ' Alpha and beta are switched on only long enough to fetch a feed that
                        ' also lists test builds.
                        updates.Settings.IncludeBeta = True
                        ' The URL has to be rebuilt after changing the track flags, since the
                        ' updater does not read the settings directly.
                        SparkleHandler.AppCastUrl = updates.Settings.GetAppCastUrl("00000000-0000-0000-0000-000000000000")
                        Dim result As NetSparkleHelper.CheckTrackResultEnum = NetSparkleHelper.CheckTrackResultEnum.None
                        Try
                            result = Await NetSparkleHelper.CheckForCurrentVersionTrackInAppCast(My.Application.Info.Version, SparkleHandler)
                        Finally
                            ' The Finally restores the release-only track and URL even if the
                            ' appcast check throws.
                            updates.Settings.IncludeAlpha = False
                            updates.Settings.IncludeBeta = False
                            SparkleHandler.AppCastUrl = updates.Settings.GetAppCastUrl("00000000-0000-0000-0000-000000000000")
                        End Try
                        If result <> NetSparkleHelper.CheckTrackResultEnum.None Then
                            ' If the running version was found on a test track, any frequency that
                            ' compares below Daily is raised to Daily, and exactly the matching
                            ' track is enabled. For example, a Beta result gives IncludeAlpha
                            ' False and IncludeBeta True.
                            If updates.Settings.CheckFrequency < CheckFrequencyEnum.Daily Then updates.Settings.CheckFrequency = CheckFrequencyEnum.Daily
                            updates.Settings.IncludeAlpha = result = NetSparkleHelper.CheckTrackResultEnum.Alpha
                            updates.Settings.IncludeBeta = result = NetSparkleHelper.CheckTrackResultEnum.Beta
                            settingsDirty = True
                        End If

                        ' Rebuilt again so the updater follows whatever track was just chosen.
                        SparkleHandler.AppCastUrl = updates.Settings.GetAppCastUrl("00000000-0000-0000-0000-000000000000")

                    End If

                    ' On a first run the quiet check is skipped. After that it runs only on daily
                    ' schedules, so monthly users are not checked here.
                    If Not IsFirstRun AndAlso updates.Settings.CheckFrequency = CheckFrequencyEnum.Daily Then
                        Dim updateInfo = Await SparkleHandler.CheckForUpdatesQuietly(False)
                        ' An available update starts the short-circuit shutdown on a thread-pool
                        ' task that is not awaited, so this method finishes without waiting for
                        ' it.
                        If updateInfo.Status = UpdateStatus.UpdateAvailable Then Task.Run(AddressOf DoShortCircuitStartShutdownAsync)
                    End If

                End If

            Catch exp As Exception
                ' Any failure while building the updater or talking to the update server is
                ' reported rather than thrown. Settings changed earlier are still saved below.
                ___BRDebug.ReportError(Global.GaldeLio.MyriadPlayout6.My.Resources.PlayoutStringResources.CheckingUpdatesServerErrorText, exp, False)
            End Try
        End If

        ' The profile is written once, and only when defaults were applied or a test track was
        ' detected.
        If settingsDirty Then CType(PlayoutSettings, PlayoutSettingsCore).SaveProfile()
    End Function

#End Region 'Updates

End Class
