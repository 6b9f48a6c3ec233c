' Two async helpers on the application: one starts the X-Keys handler when settings enable it and
' reports whether it ended up running, the other pushes the current user to favourites, the shared
' web service host and each active station.
#If DEBUG Then
Imports System.Windows.Threading
#End If
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Localisation
Imports GaldeLio.Logger
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.MyriadPlayoutCore6.UI.ViewModels.Finances
Imports GaldeLio.MyriadPlayout6.ViewModels
Imports NAudio.Wave
Imports GaldeLio.MyriadPlayoutCore6.Security
Imports GaldeLio.Licensing6

Partial Class Application
    Inherits System.Windows.Application
    Implements IAppCallback, INotifyPropertyChanged

    ''' <summary>
    ''' Returns False when support is off; otherwise the manager stays in _XKeysManager even if
    ''' startup fails, and the result is its IsRunning state once StartupAsync completes.
    ''' </summary>
    Private Async Function LoadXKeysHandlerAsync() As Task(Of Boolean)
        If PlayoutSettings.Connections.XKeysSupportEnabled Then
            _XKeysManager = New XKeysManager(PlayoutSettings.Connections.XKeysButtonSafetyMode)
            With _XKeysManager
                Await .StartupAsync(My.Application.HardwareManager)
                Return .IsRunning
            End With
        End If
        Return False
    End Function

    Private Async Function ProcessCurrentUserChangeAsync(reason As LoginReasonEnum) As Task
        ' CurrentUser is set before LoadAllSetsAsync so the sets load for that user; the reload is
        ' skipped during exit.
        If Not My.Application.ExitInProgress AndAlso Favourites IsNot Nothing Then
            Dim model = Favourites
            model.CurrentUser = CurrentUser
            Await model.LoadAllSetsAsync(My.Application.CmdLineSilent)
        End If

        ' Runs after the favourites load finishes, and also during exit.
        If SharedWebServiceHost IsNot Nothing Then SharedWebServiceHost.CurrentUser = CurrentUser
        For Each asi In ActiveStations.Values
            asi.SetCurrentUser(CurrentUser)
        Next
    End Function

End Class
