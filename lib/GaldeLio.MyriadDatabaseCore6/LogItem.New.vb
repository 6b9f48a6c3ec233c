Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class LogItem
        Public Sub New()
        End Sub

        ''' <summary>A log item expected to start at the time given.</summary>
        Public Sub New(estimatedStartDateTimeUtc As Date)
            Me.EstimatedStartDateTimeUtc = estimatedStartDateTimeUtc
        End Sub
    End Class
End Namespace
