Namespace GaldeLio.MyriadPlayoutCore6.Splits
    ''' <summary>An action on one split break, picked by its date and reference.</summary>
    Public Class SplitBreakActionEventArgs
        Inherits SplitActionEventArgsBase

        Public Property BreakDateUtc As Date
        Public Property Reference As Integer
    End Class
End Namespace
