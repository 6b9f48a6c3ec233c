Namespace GaldeLio.Common6
    Partial Public Class Metrics
        Partial Public Class ObjectWatcher
            ''' <summary>Tracks an exception on behalf of the owner, with the event's details.</summary>
            Public Sub TrackException(ex As Exception, name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
                TrackEvent($"{name} exception {ex?.GetType.Name}: {ex?.Message}", properties, metrics)
            End Sub
        End Class
    End Class
End Namespace
