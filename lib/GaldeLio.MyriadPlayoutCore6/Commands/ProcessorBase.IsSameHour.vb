Namespace GaldeLio.MyriadPlayoutCore6.Commands
    Partial Public Class ProcessorBase
        ''' <summary>True when both times fall in the same hour of the same day.</summary>
        Protected Shared Function IsSameHour(first As Date, second As Date) As Boolean
            Return first.Date = second.Date AndAlso first.Hour = second.Hour
        End Function
    End Class
End Namespace
