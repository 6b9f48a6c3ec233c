' Shows a countdown dialog that closes itself with a DialogResult of True once a given delay has
' passed. A 50 ms timer recomputes SecondsRemaining and PercentDone from the start and end times,
' raising PropertyChanged so bound controls update. OK stops the timer and closes at once, Cancel
' only reports to the watcher, and Closing stops any timer still running.
Imports System.ComponentModel
Imports System.Windows

Partial Public Class AutoRestartWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Declared as Object, so the UserClickedOk and UserClickedCancel calls are resolved late, at
    ''' run time.
    ''' </summary>
    Private ReadOnly _WindowWatcher As Object 'GaldeLio.Common6.Metrics.WindowWatcher

    Private _StartTime As Date
    Private _EndTime As Date

#Region "Nofify Property Changed Boiler Plate"

    Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region

    Private _SecondsRemaining As Integer
    Public Property SecondsRemaining As Integer
        Get
            Return _SecondsRemaining
        End Get
        Set(value As Integer)
            ' Ticks come every 50 ms but the whole-second value changes about once a second, so
            ' this check skips redundant notifications.
            If Not _SecondsRemaining.Equals(value) Then
                _SecondsRemaining = value
                NotifyPropertyChanged("SecondsRemaining")
            End If
        End Set
    End Property
    'Returns a percentage between 0 and 100
    Private _PercentDone As Double
    Public Property PercentDone As Double
        Get
            Return _PercentDone
        End Get
        Set(value As Double)
            If Not _PercentDone.Equals(value) Then
                _PercentDone = value
                NotifyPropertyChanged("PercentDone")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The timer is cleared before DialogResult closes the window, so the Closing handler finds
    ''' nothing left to stop.
    ''' </summary>
    Private Sub okButton_Click(sender As Object, e As RoutedEventArgs) Handles okButton.Click
        _TickTimer.Stop()
        _TickTimer = Nothing
        _WindowWatcher.UserClickedOk()
        Me.DialogResult = True
    End Sub

    Private Sub cancelButton_Click(sender As Object, e As RoutedEventArgs) Handles cancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub


    Public Sub New(ByVal delay As TimeSpan)
        _WindowWatcher = New GaldeLio.Common6.Metrics.WindowWatcher(Me)
        InitializeComponent()

        _StartTime = Now()
        _EndTime = Now() + delay

        ' Rounds up, so a 2.3 second delay starts the display at 3.
        Dim secondsDelay As Integer = Math.Ceiling(delay.TotalSeconds)
        Me.SecondsRemaining = secondsDelay
        Me.PercentDone = 0

        ' Interval is 50 ms, repeating until stopped.
        _TickTimer = New Timers.Timer(10 * 5)
        _TickTimer.AutoReset = True
        _TickTimer.Start()
    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)

        ' Runs here because the native window handle exists by OnSourceInitialized.
        If Common6.UI.TelerikMethods.Current.IsDarkTheme = True Then
            Common6.UI.BackgroundColourManager.HookWindowForBackground(Me)
        End If

    End Sub
    Private Sub AutoRestartWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        If _TickTimer IsNot Nothing Then
            _TickTimer.Stop()
            _TickTimer = Nothing
        End If
    End Sub
#Region " * Thread Timer "

    Private WithEvents _TickTimer As Timers.Timer


    ''' <summary>
    ''' Elapsed runs on a thread-pool thread, so closing the window must go through the Dispatcher.
    ''' </summary>
    Private Sub tickTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _TickTimer.Elapsed

        Dim remainingTime As TimeSpan = _EndTime - Now()
        Dim remainingSeconds As Double = remainingTime.TotalSeconds
        Dim secondsRemaining As Integer = Math.Ceiling(remainingSeconds)
        Me.SecondsRemaining = secondsRemaining


        Dim delayTimeSpan As TimeSpan = _EndTime - _StartTime
        Dim delaySeconds As Double = delayTimeSpan.TotalSeconds
        ' With a 10 s delay and 2.5 s left, this gives 100 - 25 = 75; the last tick can pass 100.
        Dim percentDone As Double = 100 - (100 * (remainingSeconds / delaySeconds))
        Me.PercentDone = percentDone


        ' The timer is cleared first, and any exception from setting DialogResult is ignored.
        If remainingSeconds < 0 Then
            _TickTimer.Stop()
            _TickTimer = Nothing
            Try
                Me.Dispatcher.Invoke(Sub()
                                         Me.DialogResult = True
                                     End Sub)
            Catch ex As Exception
                'do nothing
            End Try

            Return
        End If

    End Sub


#End Region
End Class
