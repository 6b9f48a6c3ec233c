Option Strict On
Option Explicit On
Option Infer On

Imports System.Diagnostics.CodeAnalysis
Imports System.Net.Sockets
Imports System.Timers
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Localisation.Translation

Namespace MyriadPlayoutStatus6

''' <summary>
''' Startup sets up logging, metrics and settings, then starts a one-shot timer whose handler
''' restarts it, so periodic work repeats without ticks overlapping; Exit and ShutdownApplication
''' share the _IsShutdown flag so teardown runs once.
''' </summary>
Public Class Application

        Private Const MYRIADPLAYOUT6_APPINSIGHTS_CONNSTRING As String =
            "InstrumentationKey=<app-insights-instrumentation-key>;" +
            "IngestionEndpoint=https://northeurope-2.in.applicationinsights.azure.com/;" +
            "LiveEndpoint=https://northeurope.livediagnostics.monitor.azure.com/"
    Private Const STATUS_RAYGUN_APIKEY As String =
            "<raygun-api-key>"

    Friend WithEvents AppMetrics As New Metrics(Me, False) 'Do not use Raygun because we handle errors here in UI

    Private _IsShutdown As Boolean


        Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup

            'Xceed components license key
            Xceed.Wpf.Toolkit.Licenser.LicenseKey = "<xceed-license-key>"

            ' Debug logging is set up first because every later step traces through Append and
            ' EnterMethod2.
            InitDebug("", Environment.GetCommandLineArgs.ToList)
            EnterMethod2()

            Append("Setting library debug modes")
            CommonUIShared.SetDebugMode(SharedConfig)

            ' A second copy exits with code -1 and returns before metrics or settings are touched,
            ' so it reports and changes nothing.
            If IsApplicationAlreadyRunning(False) Then
                Shutdown(exitCode:= - 1)
                Return
            End If

        AppMetrics.InitializeApplication(
            New Metrics.InitMetricsParams(
                MYRIADPLAYOUT6_APPINSIGHTS_CONNSTRING,
                STATUS_RAYGUN_APIKEY,
                True),
            "PlayoutStatus")

        ' The machine name becomes the user id, so error reports are grouped per computer.
        Metrics.SetRaygunUserId(My.Computer.Name)

            'Find out if the application has been upgraded and if so, if the previous version left the settings upgrade required flag set
            If My.Settings.UpgradeRequired Then
                'An upgrade took place and the last update flagged it hasn't been performed,
                'so upgrade the settings now.
                Try
                    ' The flag is cleared and saved only after Upgrade succeeds; if Upgrade
                    ' throws, the flag stays set and the upgrade is retried on the next launch.
                    My.Settings.Upgrade()
                    'Reset the Upgrade Required flag
                    My.Settings.UpgradeRequired = False
                    'and save that change
                    My.Settings.Save()

                Catch ex As Exception
                    'Probably an error in reading the old user.config file.
                    'May as well just silently ignore this as there's nothing really
                    'that can be done anyway.
                End Try
            End If

            ' When no settings can be read, defaults are written straight away, so the next start
            ' finds a file.
            Settings = StatusApplicationSettings.ReadFromSettingsFile()
            If Settings Is Nothing Then
                Settings = New StatusApplicationSettings
                Settings.WriteSettingsToFile()
            End If

            AppMetrics.ApplicationStartupFinished()

            ' With AutoReset off the timer fires once; the Elapsed handler restarts it in its
            ' Finally block, so the next 30-second wait starts only after the handler's work,
            ' including the awaited cleanup, has finished.
            _AppTimer = New System.Timers.Timer(interval:=30000) With {.AutoReset = False}
            _AppTimer.Start()
            ExitMethod2()
        End Sub

        Private Sub Application_Exit(ByVal sender As Object, e As ExitEventArgs) Handles Me.Exit
            EnterMethod2(message:=$"Exit Code: {CType(e, ExitEventArgs).ApplicationExitCode}")
            ' Exit can follow an explicit ShutdownApplication call; the flag stops teardown from
            ' running twice.
            If Not _IsShutdown Then
                ShutdownApplication()
            End If
            ExitMethod2()
        End Sub


        ''' <summary>
        ''' Returns True on both paths. The flag is set before any work, so a repeated call returns
        ''' early. The timer is stopped first, so no tick runs during teardown. Errors from saving
        ''' settings are ignored, so shutdown still finishes. Logs are flushed after ExitMethod2, so
        ''' that last trace is written too.
        ''' </summary>
        Friend Function ShutdownApplication() As Boolean
            EnterMethod2()

            If _IsShutdown Then
                ExitMethod2(message:="Already shutdown")
                Return True
            End If

            _IsShutdown = True

            If _AppTimer IsNot Nothing Then _AppTimer.Stop()

            Try
                My.Settings.Save()
            Catch ex As Exception
            End Try

            MainWindow = Nothing

            ExitMethod2()
            FlushAsyncLogs()
            Return True
        End Function

        Friend Property Settings As StatusApplicationSettings


#Region "Time Since Last Statistics Claculation"

        ''' <summary>
        ''' Stays Nothing until the first statistics send, and the handler treats that Nothing as
        ''' the first run.
        ''' </summary>
        Private _TimeSinceLastStatisticsStopwatch As Stopwatch
        ''' <summary>
        ''' The UTC day of the last debug cleanup; while it holds the default value, cleanup has not
        ''' run yet.
        ''' </summary>
        Private _LastDebugCleanupDateUtc As Date

        Private WithEvents _AppTimer As System.Timers.Timer

        'Send new statistics every 1 hour
        Private ReadOnly STATS_INTERVAL As TimeSpan = TimeSpan.FromHours(1)

#End Region
        Private Async Sub _AppTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _AppTimer.Elapsed
            Try
            ' Statistics go out on the first tick, about 30 s after startup, and then on the first
            ' tick after more than an hour has passed. For example, after a send at 10:00:00, the
            ' ticks up to 11:00:00 skip it and a tick at about 11:00:30 sends.
            If _TimeSinceLastStatisticsStopwatch Is Nothing OrElse
                _TimeSinceLastStatisticsStopwatch.Elapsed > STATS_INTERVAL Then

                Dim FirstRun As Boolean = _TimeSinceLastStatisticsStopwatch Is Nothing

                Dim sharedProps As New Dictionary(Of String, String)
                If FirstRun Then
                    sharedProps.Add("reason", "firstRun")
                Else
                    sharedProps.Add("reason", "periodic")
                End If
                SendApplicationMetricsStatistics(sharedProps)
            End If

            ' Cleanup runs at most once per UTC day, only with debug logging on, and only after
            ' minute 12 of the hour. A tick at 00:05 UTC skips it; a tick at 00:13 runs it and
            ' records today's date, so the remaining ticks that day skip it.
            If DebugEnabled And (_LastDebugCleanupDateUtc = Nothing Or (Date.UtcNow.Date > _LastDebugCleanupDateUtc)) AndAlso Date.UtcNow.Minute > 12 Then
                _LastDebugCleanupDateUtc = Date.UtcNow.Date

                Await CleanupAsync()
            End If

            Catch ex As Exception
                ' The exception is logged rather than rethrown, and Finally restarts the timer, so
                ' one failed tick does not stop later ticks.
                Append(ex.ToString())
            Finally
                _AppTimer.Start()
            End Try
        End Sub


        ''' <summary>
        ''' Makes a send that starts while another is running return without doing anything.
        ''' </summary>
        Private _SendStatsInProgress As Boolean = False

        ''' <summary>
        ''' The caller's dictionary is copied, so the keys added here do not change it. The
        ''' stopwatch is stopped during the send and restarted afterwards, so the one-hour interval
        ''' counts from the end of the last send.
        ''' </summary>
        Private Sub SendApplicationMetricsStatistics(ByVal sharedProps As Dictionary(Of String, String))
            If _SendStatsInProgress Then Return
            _SendStatsInProgress = True

            If _TimeSinceLastStatisticsStopwatch IsNot Nothing Then _TimeSinceLastStatisticsStopwatch.Stop()

            Dim props As New Dictionary(Of String, String)(sharedProps)
            Dim metricValues As New Dictionary(Of String, Double)

            With Settings
                ' Only "True" or "False" is reported, depending on whether a comparison assembly
                ' path is set; the path itself is not sent.
                props.Item("hasComparisonAssembly") = CStr(Not String.IsNullOrWhiteSpace(.ComparisonAssemblyPath))
                metricValues.Item("numberComputers") = .ConnectionSettings.Count
            End With

            AppMetrics.TrackEvent("App.Settings", props, metricValues)

            If _TimeSinceLastStatisticsStopwatch Is Nothing Then
                _TimeSinceLastStatisticsStopwatch = Stopwatch.StartNew
            Else
                _TimeSinceLastStatisticsStopwatch.Restart()
            End If

            _SendStatsInProgress = False
        End Sub


        Friend ReadOnly Property Info() As ApplicationServices.AssemblyInfo
            Get
                ' Each read builds a new AssemblyInfo for the executing assembly.
                Return New ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
            End Get
        End Property

        Public Enum DebugMode
            Off = 0
            Normal = 5
            Maximum = 10
            AdHocDisable = 1000
        End Enum
    End Class

End Namespace
