Namespace GaldeLio.Common6
    Partial Public Class Metrics
        Partial Public Class ObjectWatcher
            ''' <summary>Tracks the event with its properties given as name, value, name, value...</summary>
            Public Sub TrackEvent(name As String, propertyPairs As String())
                TrackEvent(name, GetPropertiesFromPairsArray(propertyPairs))
            End Sub
        End Class
    End Class
End Namespace
