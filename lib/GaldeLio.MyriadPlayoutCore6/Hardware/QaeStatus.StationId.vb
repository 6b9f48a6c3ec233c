Namespace GaldeLio.MyriadPlayoutCore6.Hardware
    Partial Public Class QaeStatus
        ''' <summary>The station whose audio engine the line shows (its reference); -1 for every station.</summary>
        Public Property StationId As Integer
            Get
                Return Reference
            End Get
            Set(value As Integer)
                Reference = value
            End Set
        End Property
    End Class
End Namespace
