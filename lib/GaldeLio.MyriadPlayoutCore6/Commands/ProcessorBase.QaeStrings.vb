Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.Commands
    Partial Public MustInherit Class ProcessorBase
        ''' <summary>
        ''' Joins every QaeModeEnum name with commas, in the order Enum.GetNames gives, for help and
        ''' error texts.
        ''' </summary>
        Public Shared Function GetValidQaeModesString() As String
            Return String.Join(", ", [Enum].GetNames(GetType(DbCoreShared.QaeModeEnum)))
        End Function

        ''' <summary>
        ''' Does the same for LogItemChainTypeEnum.
        ''' </summary>
        Public Shared Function GetValidLogItemChainTypesString() As String
            Return String.Join(", ", [Enum].GetNames(GetType(LogItemChainTypeEnum)))
        End Function
    End Class
End Namespace
