Namespace GaldeLio.Common6
    ''' <summary>
    ''' Usage telemetry. No telemetry service is configured here, so events are only written to the
    ''' debug log.
    ''' </summary>
    Public Class Metrics
        Public Shared Function GetPropertiesFromPairsArray(ParamArray pairs() As Object) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For i = 0 To pairs.Length - 2 Step 2
                result(CStr(pairs(i))) = Convert.ToString(pairs(i + 1), Globalization.CultureInfo.InvariantCulture)
            Next
            Return result
        End Function

        ''' <summary>Tracks events on behalf of one object.</summary>
        Public Class ObjectWatcher
            Private ReadOnly _OwnerName As String

            Sub New(owner As Object, Optional trackCreation As Boolean = True, Optional trackDisposal As Boolean = True)
                _OwnerName = owner?.GetType.Name
            End Sub

            Public Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
                Dim details = If(properties Is Nothing, "", String.Join(",", properties.Select(Function(p) $"{p.Key}={p.Value}")))
                Append($"Metrics {_OwnerName}.{name} {details}", DebugMode.Trace)
            End Sub
        End Class
    End Class
End Namespace
