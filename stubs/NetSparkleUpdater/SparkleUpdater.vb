' Stand-in for NetSparkle's SparkleUpdater (NetSparkle is not served): an updater with no update
' feed to read, so every check finds no update and no update window is shown.
Imports System.ComponentModel
Imports NetSparkleUpdater.Configurations
Imports NetSparkleUpdater.Enums
Imports NetSparkleUpdater.Interfaces

Namespace NetSparkleUpdater
    Public Delegate Sub CancelEventHandlerAsync(sender As Object, e As CancelEventArgs)
    Public Delegate Sub CloseApplicationHandler()

    Public Class UpdateInfo
        Public Sub New(status As UpdateStatus)
            Me.Status = status
        End Sub

        Public ReadOnly Property Status As UpdateStatus
        ''' <summary>The versions the feed offers; none, as there is no feed.</summary>
        Public ReadOnly Property Updates As New List(Of AppCastItem)
    End Class

    ''' <summary>A version offered by the feed, and its channel (alpha, beta, or none for a release).</summary>
    Public Class AppCastItem
        Public Property Version As String
        Public Property Channel As String
    End Class

    Public Class SparkleUpdater
        Implements IDisposable

        Public Event PreparingToExit As CancelEventHandler
        Public Event PreparingToExitAsync As CancelEventHandlerAsync
        Public Event CloseApplicationAsync As CloseApplicationHandler

        Public Sub New(appCastUrl As String, signatureVerifier As ISignatureVerifier)
            Me.AppCastUrl = appCastUrl
        End Sub

        Public Property AppCastUrl As String
        Public Property Configuration As Configuration
        Public Property UIFactory As IUIFactory
        Public Property ShowsUIOnMainThread As Boolean
        Public Property SecurityProtocolType As Net.SecurityProtocolType

        Public Function CheckForUpdatesQuietly(ignoreSkippedVersions As Boolean) As Task(Of UpdateInfo)
            Return Task.FromResult(New UpdateInfo(UpdateStatus.UpdateNotAvailable))
        End Function

        Public Function CheckForUpdatesAtUserRequest(ignoreSkippedVersions As Boolean) As Task(Of UpdateInfo)
            Return Task.FromResult(New UpdateInfo(UpdateStatus.UpdateNotAvailable))
        End Function

        ''' <summary>With no update found there is nothing to show.</summary>
        Public Sub ShowUpdateNeededUI(isUpdateAlreadyDownloaded As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
