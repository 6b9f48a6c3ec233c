Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabaseBase
        ''' <summary>The station whose attributes a station uses: each station keeps its own.</summary>
        Public Function GetStationAttributesId(stationId As Integer) As Integer
            Return stationId
        End Function
    End Class
End Namespace
