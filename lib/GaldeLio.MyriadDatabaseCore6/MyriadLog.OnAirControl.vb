Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadLog
        Private _OnAirControl As OnAirControl

        ''' <summary>Who controls the station on air, made for the log's database when first asked.</summary>
        Public Property OnAirControl As OnAirControl
            Get
                If _OnAirControl Is Nothing AndAlso Database IsNot Nothing Then _OnAirControl = New OnAirControl(Database, StationId)
                Return _OnAirControl
            End Get
            Set(value As OnAirControl)
                _OnAirControl = value
            End Set
        End Property
    End Class
End Namespace
