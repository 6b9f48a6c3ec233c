Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' A station's audio engine: how a change of its mode is asked for, and why. A class, since the
    ''' program imports its members.
    ''' </summary>
    Public NotInheritable Class IQae
        Public Enum ChangeModeReasonEnum
            Command
            AutoPresenter
            StationClose
            ControllerFreeze
            Api
            WebSocket
            WebServer
        End Enum

        ''' <summary>
        ''' The mode to change to, where the log starts (StartSequence), or the player whose item the
        ''' log follows on from (StartAfterItemInPlayer, 0 for none), and whether to ask the user.
        ''' </summary>
        Public Class ChangeModeParams
            Public Property NewMode As DbCoreShared.QaeModeEnum
            Public Property StartSequence As LogItemSequence
            Public Property StartAfterItemInPlayer As Integer
            Public Property Reason As ChangeModeReasonEnum
            Public Property PromptStartAfterCurrent As Boolean
            Public Property ForceTakeOnAirControl As Boolean
            Public Property SilentMode As Boolean
        End Class
    End Class
End Namespace
