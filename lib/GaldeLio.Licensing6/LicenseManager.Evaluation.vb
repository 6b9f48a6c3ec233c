Namespace GaldeLio.Licensing6
    Partial Public Class LicenseManager
        ''' <summary>How long the evaluation runs without restrictions, or that there is none.</summary>
        Public ReadOnly Property EvaluationDaysDescription As String
            Get
                Return If(IsEvaluationLicense, $"Evaluation licence: no restrictions for the first {EvaluationFreeRunDays} days.", "No evaluation licence was granted.")
            End Get
        End Property

        ''' <summary>When this evaluation run ends, if it does.</summary>
        Public ReadOnly Property EvaluationNotes As String
            Get
                Return If(EvaluationThisRunExpiryDateUtc.HasValue, $"This run ends at {EvaluationThisRunExpiryDateUtc.Value.ToLocalTime():g}.", "")
            End Get
        End Property
    End Class
End Namespace
