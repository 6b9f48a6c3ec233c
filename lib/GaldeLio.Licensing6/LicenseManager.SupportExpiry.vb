Namespace GaldeLio.Licensing6
    Partial Public Class LicenseManager
        ''' <summary>The granted licence's end as the status reports it: empty with no end, else its date, or that it has ended.</summary>
        Public ReadOnly Property SupportExpiryStatus As String
            Get
                If Not ExpiryDateUtc.HasValue Then Return ""
                If ExpiryDateUtc.Value < Date.UtcNow Then Return "Expired " & ExpiryDateUtc.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                Return "Expires " & ExpiryDateUtc.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>The main window's support warning: the granted licence has ended and the warning is not put off until later.</summary>
        Public ReadOnly Property IsSupportExpiredWarningVisible As Boolean
            Get
                Return ExpiryDateUtc.HasValue AndAlso ExpiryDateUtc.Value < Date.UtcNow AndAlso
                    If(SuppressSupportExpiredWarningUntilUtc, Date.MinValue) <= Date.UtcNow
            End Get
        End Property
    End Class
End Namespace
