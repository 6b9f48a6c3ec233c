Imports System.Threading.Tasks
Imports NetSparkleUpdater

Namespace GaldeLio.Common6.Updates
    ''' <summary>Update checks the program makes through its updater.</summary>
    Public NotInheritable Class NetSparkleHelper
        Private Sub New()
        End Sub

        Public Enum CheckTrackResultEnum
            None
            Alpha
            Beta
        End Enum

        ''' <summary>The test track (alpha or beta) on which the feed offers the running version; None when it is a release or not offered.</summary>
        Public Shared Async Function CheckForCurrentVersionTrackInAppCast(currentVersion As Version, sparkle As SparkleUpdater) As Task(Of CheckTrackResultEnum)
            Dim info = Await sparkle.CheckForUpdatesQuietly(True)
            Dim item = info?.Updates.FirstOrDefault(Function(u) u.Version = currentVersion.ToString())
            Select Case item?.Channel?.ToLowerInvariant()
                Case "alpha"
                    Return CheckTrackResultEnum.Alpha
                Case "beta"
                    Return CheckTrackResultEnum.Beta
                Case Else
                    Return CheckTrackResultEnum.None
            End Select
        End Function
    End Class
End Namespace
