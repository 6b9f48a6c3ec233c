Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    Partial Public Class DashboardControl
        ''' <summary>The dashboard's item the line acts on, counted from 1 (its reference).</summary>
        Public Property ItemNumber As Integer
            Get
                Return Reference
            End Get
            Set(value As Integer)
                Reference = value
            End Set
        End Property

        ''' <summary>Whether the line acts on the dashboard of StationId only, rather than the first one open.</summary>
        Public Property UseStationId As Boolean
        Public Property StationId As Integer = -1
    End Class
End Namespace
