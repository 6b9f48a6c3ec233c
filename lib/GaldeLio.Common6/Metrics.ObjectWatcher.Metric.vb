Namespace GaldeLio.Common6
    Partial Public Class Metrics
        Partial Public Class ObjectWatcher
            ''' <summary>Tracks a measured value (e.g. a duration in milliseconds).</summary>
            Public Sub TrackMetric(name As String, value As Double, properties As Dictionary(Of String, String))
                Dim details = If(properties Is Nothing, "", String.Join(",", properties.Select(Function(p) $"{p.Key}={p.Value}")))
                Append($"Metric {_OwnerName}.{name}={value.ToInvariantString} {details}", DebugMode.Trace)
            End Sub

            ''' <summary>Pairs of name and value as event properties (see Metrics.GetPropertiesFromPairsArray).</summary>
            Public Shared Function GetPropertiesFromPairsArray(ParamArray pairs() As Object) As Dictionary(Of String, String)
                Return Metrics.GetPropertiesFromPairsArray(pairs)
            End Function
        End Class
    End Class
End Namespace
