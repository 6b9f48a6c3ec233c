Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class DatabaseSettings
        ''' <summary>
        ''' Created with each DatabaseSettings, so it is not Nothing until reassigned.
        ''' </summary>
        Public Property SmartInfo As New SmartInfo.SmartInfoSettings
    End Class
End Namespace
