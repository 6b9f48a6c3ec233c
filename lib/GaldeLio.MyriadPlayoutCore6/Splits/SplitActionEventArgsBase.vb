Namespace GaldeLio.MyriadPlayoutCore6.Splits
    ''' <summary>An action on a split group or a split break.</summary>
    Public MustInherit Class SplitActionEventArgsBase
        Inherits EventArgs

        Public Enum ActionTypeEnum
            Play
            Cue
            Dump
            DumpAll
            CueGroupIntoEmptyOpenema
        End Enum

        Public Property ActionType As ActionTypeEnum
    End Class
End Namespace
