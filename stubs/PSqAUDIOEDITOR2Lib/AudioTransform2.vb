' Stand-in for the PSQ audio transform library (vendor COM, not served): its level conversion.
Namespace PSqAUDIOTRANSFORM2Lib
    Public Class AudioTransform2
        ''' <summary>A level in percent of full scale as decibels: 100 is 0 dB, 50 about -6 dB.</summary>
        Public Function PercentToDB(percent As Double) As Single
            Return CSng(20 * Math.Log10(Math.Max(percent, 0.000001) / 100))
        End Function
    End Class
End Namespace
