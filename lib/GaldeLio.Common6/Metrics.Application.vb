Namespace GaldeLio.Common6
    Partial Public Class Metrics
        ''' <summary>
        ''' Shared by every instance: set once through SetRaygunUserId and read by
        ''' InitializeApplication, so it must be set before that call to appear in App.Start. It
        ''' stays Nothing until then.
        ''' </summary>
        Private Shared _RaygunUserId As String
        Private ReadOnly _OwnerName As String
        Private _ApplicationName As String
        Private _StartupWatch As Stopwatch

        ''' <summary>useRaygun: also report unhandled errors (no error service is configured here).</summary>
        Sub New(owner As Object, useRaygun As Boolean)
            ' A Nothing owner leaves the name Nothing. TrackEvent uses this name only while no
            ' application name has been set.
            _OwnerName = owner?.GetType.Name
            ' The watch starts when the object is built, not when InitializeApplication runs, so
            ' startupSeconds measures from construction.
            _StartupWatch = Stopwatch.StartNew
        End Sub

        ''' <summary>The telemetry connection and error-report key for a program.</summary>
        Public Class InitMetricsParams
            Public ReadOnly Property ConnectionString As String
            Public ReadOnly Property RaygunApiKey As String
            Public ReadOnly Property TrackExceptions As Boolean

            Sub New(connectionString As String, raygunApiKey As String, trackExceptions As Boolean)
                Me.ConnectionString = connectionString
                Me.RaygunApiKey = raygunApiKey
                Me.TrackExceptions = trackExceptions
            End Sub
        End Class

        Public Shared Sub SetRaygunUserId(userId As String)
            _RaygunUserId = userId
        End Sub

        Public Sub InitializeApplication(parameters As InitMetricsParams, applicationName As String)
            _ApplicationName = applicationName
            ' If no user id was set, the value Nothing is converted to an empty string, giving
            ' "user=".
            TrackEvent("App.Start", GetPropertiesFromPairsArray("user", _RaygunUserId))
        End Sub

        Public Sub ApplicationStartupFinished()
            TrackEvent("App.StartupFinished", Nothing, New Dictionary(Of String, Double) From {{"startupSeconds", _StartupWatch.Elapsed.TotalSeconds}})
        End Sub

        Public Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
            ' Properties come first and metrics after them, all joined by commas. A Nothing
            ' dictionary counts as empty, so properties {user=u1} and metrics {value=3} give
            ' "user=u1,value=3".
            Dim details = String.Join(",", If(properties, New Dictionary(Of String, String)).Select(Function(p) $"{p.Key}={p.Value}").
                Concat(If(metrics, New Dictionary(Of String, Double)).Select(Function(p) $"{p.Key}={p.Value}")))
            Append($"Metrics {If(_ApplicationName, _OwnerName)}.{name} {details}", DebugMode.Trace)
        End Sub
    End Class
End Namespace
