Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A station's playout engine as seen from the database side: how its mode changes are asked for.</summary>
    Public Interface IQae
        ''' <summary>What asked for a mode change.</summary>
        Enum ChangeModeReasonEnum
            Command
            Api
            WebSocket
            WebServer
            AutoPresenter
            StationClose
            ControllerFreeze
        End Enum

        ''' <summary>A mode change: the new mode, where the log starts, why, and how it is carried out.</summary>
        Class ChangeModeParams
            Public Property StartSequence As LogItemSequence
            Public Property NewMode As DbCoreShared.QaeModeEnum
            Public Property Reason As ChangeModeReasonEnum
            ''' <summary>Start the new mode once the current item has played, after asking the user.</summary>
            Public Property PromptStartAfterCurrent As Boolean
            Public Property ForceTakeOnAirControl As Boolean
            Public Property SilentMode As Boolean
        End Class
    End Interface
End Namespace
