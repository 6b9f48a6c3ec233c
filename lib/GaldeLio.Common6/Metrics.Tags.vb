Namespace GaldeLio.Common6
    Partial Public Class Metrics
        Private Shared ReadOnly _RaygunTags As New List(Of String)

        ''' <summary>Adds a tag to the program's error reports (e.g. the database's audio format); each tag once.</summary>
        Public Shared Sub AddRaygunTag(tag As String)
            SyncLock _RaygunTags
                If Not _RaygunTags.Contains(tag) Then _RaygunTags.Add(tag)
            End SyncLock
        End Sub

        ''' <summary>Tracks a measured value of the program (e.g. the number of stations on air).</summary>
        Public Sub TrackMetric(name As String, value As Double, Optional properties As Dictionary(Of String, String) = Nothing)
            TrackEvent(name, properties, New Dictionary(Of String, Double) From {{"value", value}})
        End Sub
    End Class
End Namespace
