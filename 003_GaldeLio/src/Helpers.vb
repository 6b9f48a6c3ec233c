' Supplies two shared string commands that open a URL through the shell, and the help variant
' first records a metrics event. The static constructor wires both commands to their execute
' methods. A private shared instance, built with the flag constructor, is the object whose
' SharedMetrics the help path reports through.
Imports System.Windows.Threading
Imports System.ComponentModel

Public Class Helpers
    ''' <summary>
    ''' Built with True so its SharedMetrics watcher exists when ExecuteOpenHelpUrl tracks through
    ''' it.
    ''' </summary>
    Private Shared ReadOnly SharedInstance As New Helpers(True)

    Friend SharedMetrics As Common6.Metrics.ObjectWatcher

    Sub New()

    End Sub

    Sub New(isSharedInstance As Boolean)
        If isSharedInstance Then
            SharedMetrics = New Common6.Metrics.ObjectWatcher(Me, False, False)
        End If
    End Sub

    Shared Sub New()
        OpenUrlCommand = New Prism.Commands.DelegateCommand(Of String)(AddressOf ExecuteOpenUrl)
        OpenHelpUrlCommand = New Prism.Commands.DelegateCommand(Of String)(AddressOf ExecuteOpenHelpUrl)
    End Sub

    Public Shared Property OpenUrlCommand As Prism.Commands.DelegateCommand(Of String)

    Public Shared Sub ExecuteOpenUrl(url As String)
        If String.IsNullOrWhiteSpace(url) Then
            Return
        End If

        Try
            Process.Start(url)
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("Failed to open url '" & url & "': " & ex.ToString())
        End Try
    End Sub

    Public Shared Property OpenHelpUrlCommand As Prism.Commands.DelegateCommand(Of String)

    Public Shared Sub ExecuteOpenHelpUrl(HelpUrl As String)
        If String.IsNullOrWhiteSpace(HelpUrl) Then
            Return
        End If
        Try
            ' Tracking errors are swallowed, so a metrics failure never stops the help page from
            ' opening.
            SharedInstance.SharedMetrics.TrackEvent("OpenHelpUrl", Common6.Metrics.GetPropertiesFromPairsArray("url", HelpUrl), Nothing)
        Catch ex As Exception
        End Try

        Try
            Process.Start(HelpUrl)
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("Failed to open help url '" & HelpUrl & "': " & ex.ToString())
        End Try
    End Sub

End Class
