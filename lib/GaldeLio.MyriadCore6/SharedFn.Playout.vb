Namespace GaldeLio.MyriadCore6.Connections
    Partial Public NotInheritable Class SharedFn
        ''' <summary>The path under which the playout program serves its REST API and hub; a profile suffix makes one per profile.</summary>
        Public Shared Function GetPlayoutServiceBasePath(suffix As String) As String
            Return "MyriadPlayout" & suffix
        End Function

        ''' <summary>The SignalR group of a station's playout events (QAE, log, smart info).</summary>
        Public Shared Function GetStationGroupName(stationId As Integer) As String
            Return $"Station_{stationId}"
        End Function

        ''' <summary>The SignalR group of the split players of a station.</summary>
        Public Shared Function GetSplitPlayerGroupName(stationId As Integer) As String
            Return $"SplitPlayer_{stationId}"
        End Function

        ''' <summary>The SignalR group of a station's split manager (its controller).</summary>
        Public Shared Function GetSplitManagerGroupName(stationId As Integer) As String
            Return $"SplitManager_{stationId}"
        End Function

        ''' <summary>The OCP station manager's address on a computer: http(s)://computer:port/.</summary>
        Public Shared Function GetOcpServiceAddress(computerAddress As String, port As Integer, secure As Boolean) As String
            Return $"{If(secure, "https", "http")}://{computerAddress}:{port}/"
        End Function
    End Class
End Namespace
