' Client-side view-model for one encoder reached through a shared service connection, exposing its
' info, audio levels and recent event log for data binding, plus start and stop commands. Every
' remote operation goes through ServiceConnectionProxy.HubProxy, invoking a named hub method with
' the encoder's Guid and reading back a result object carrying Result, ExceptionMessage and
' FailMessage. ServiceConnectionProxy must be assigned before the commands are queried, because
' the CanExecute checks read its IsConnected directly. A successful start or stop updates
' IsStreaming locally and asks both commands to re-evaluate.
Imports System.Threading.Tasks
Imports System.Windows

Namespace Connections
Public Class EncoderConnectionProxy
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Friend so other classes in the assembly can raise change notifications for this object by
    ''' property name.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private _EncoderInfo As Encoder1.Core.EncoderInfo
    Public Property EncoderInfo As Encoder1.Core.EncoderInfo
        Get
            Return _EncoderInfo
        End Get
        Set(ByVal value As Encoder1.Core.EncoderInfo)
            ' Notifies only when the value differs by Equals, but assigning Nothing over Nothing
            ' still notifies because the null check short-circuits first.
            If _EncoderInfo Is Nothing OrElse Not _EncoderInfo.Equals(value) Then
                _EncoderInfo = value
                NotifyPropertyChanged("EncoderInfo")
            End If
        End Set
    End Property

    Private _Levels As Multimedia6.LevelsStructure
    Public Property Levels As Multimedia6.LevelsStructure
        Get
            Return _Levels
        End Get
        Set(ByVal value As Multimedia6.LevelsStructure)
            ' Both PropertyChanged and LevelsUpdated fire only on a change by Equals, so repeated
            ' identical level readings do not flood listeners.
            If Not _Levels.Equals(value) Then
                _Levels = value
                NotifyPropertyChanged("Levels")
                RaiseEvent LevelsUpdated(Me, Levels)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lets code subscribe to level changes with the sender and new value without going through
    ''' property-change notification.
    ''' </summary>
    Public Event LevelsUpdated As Action(Of EncoderConnectionProxy, Multimedia6.LevelsStructure)

    Private _ServiceConnectionProxy As ServiceConnectionProxy
    Public Property ServiceConnectionProxy As ServiceConnectionProxy
        Get
            Return _ServiceConnectionProxy
        End Get
        Set(value As ServiceConnectionProxy)
            If _ServiceConnectionProxy Is Nothing OrElse Not _ServiceConnectionProxy.Equals(value) Then
                _ServiceConnectionProxy = value
                NotifyPropertyChanged("ServiceConnectionProxy")
            End If
        End Set
    End Property

    Private _RecentEvents As ObjectModel.ObservableCollection(Of Encoder1.Core.EventLogItem)
    Public Property RecentEvents As ObjectModel.ObservableCollection(Of Encoder1.Core.EventLogItem)
        Get
            ' Lazily creates an empty collection so bindings and callers never receive Nothing
            ' from the getter.
            If _RecentEvents Is Nothing Then _RecentEvents = New ObjectModel.ObservableCollection(Of Encoder1.Core.EventLogItem)()

            Return _RecentEvents
        End Get
        Set(value As ObjectModel.ObservableCollection(Of Encoder1.Core.EventLogItem))
            ' Only replacing the collection instance is reported here; adds and removes inside it
            ' are reported by the ObservableCollection itself.
            If _RecentEvents Is Nothing OrElse Not _RecentEvents.Equals(value) Then
                _RecentEvents = value
                NotifyPropertyChanged("RecentEvents")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Prism re-queries CanExecuteStartEncoder only when RaiseCanExecuteChanged is called, which
    ''' the execute methods do after a successful start or stop.
    ''' </summary>
    Public ReadOnly Property StartEncoderCommand As Prism.Commands.DelegateCommand = New Prism.Commands.DelegateCommand(AddressOf ExecuteStartEncoderAsync, AddressOf CanExecuteStartEncoder)
    ''' <summary>
    ''' Start and stop are mutually exclusive: with a connection and encoder info, start is enabled
    ''' only while not streaming and stop only while streaming.
    ''' </summary>
    Private Function CanExecuteStartEncoder() As Boolean
        If Not Me.ServiceConnectionProxy.IsConnected Then Return False

        If EncoderInfo Is Nothing Then Return False

        Return Not EncoderInfo.IsStreaming
    End Function
    Public ReadOnly Property StopEncoderCommand As Prism.Commands.DelegateCommand = New Prism.Commands.DelegateCommand(AddressOf ExecuteStopEncoderAsync, AddressOf CanExecuteStopEncoder)
    Private Function CanExecuteStopEncoder() As Boolean
        If Not Me.ServiceConnectionProxy.IsConnected Then Return False

        If EncoderInfo Is Nothing Then Return False

        Return EncoderInfo.IsStreaming
    End Function

    ''' <summary>
    ''' Async Sub has no awaiting caller, so every exception is caught here and reported rather than
    ''' escaping to the dispatcher.
    ''' </summary>
    Private Async Sub ExecuteStartEncoderAsync()
        Try
            ' Repeats the CanExecute guards, since the command can be executed without its
            ' CanExecute being checked first.
            If EncoderInfo Is Nothing OrElse Not Me.ServiceConnectionProxy.IsConnected Then Return

            Dim result = Await Me.ServiceConnectionProxy.HubProxy.Invoke(Of Encoder1.Core.IEncoderManager.BooleanResult)("StartEncoder", EncoderInfo.Guid)
            ' IsStreaming is set locally from the result instead of being re-fetched, then both
            ' commands are re-queried so the buttons swap state.
            If result.Result Then
                EncoderInfo.IsStreaming = True
                Me.StartEncoderCommand.RaiseCanExecuteChanged()
                Me.StopEncoderCommand.RaiseCanExecuteChanged()
            ElseIf result.ExceptionMessage > "" Then
                ReportError("starting the encoder", result.ExceptionMessage, False)
            Else
                MessageBox.Show($"{result.FailMessage}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        Catch ex As Exception
            ' Covers transport and hub invocation failures, as opposed to failures reported inside
            ' the result object.
            ReportError("calling StartEncoder", ex, False, False)
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of ExecuteStartEncoderAsync, clearing IsStreaming on success.
    ''' </summary>
    Private Async Sub ExecuteStopEncoderAsync()
        Try
            If Not Me.ServiceConnectionProxy.IsConnected OrElse EncoderInfo Is Nothing Then Return

            Dim result As Encoder1.Core.IEncoderManager.BooleanResult = Await Me.ServiceConnectionProxy.HubProxy.Invoke(Of Encoder1.Core.IEncoderManager.BooleanResult)("StopEncoder", EncoderInfo.Guid)
            If result.Result Then
                EncoderInfo.IsStreaming = False
                Me.StartEncoderCommand.RaiseCanExecuteChanged()
                Me.StopEncoderCommand.RaiseCanExecuteChanged()
            ElseIf result.ExceptionMessage > "" Then
                ReportError("Stopping the encoder", result.ExceptionMessage, False)
            Else
                MessageBox.Show($"{result.FailMessage}", GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        Catch ex As Exception
            ReportError("calling StopEncoder", ex, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when disconnected, without encoder info or when the hub returns no result;
    ''' there is no Try, so hub exceptions propagate to the awaiting caller.
    ''' </summary>
    Friend Async Function SetNowPlayingAsync(title As String, artist As String) As Task(Of Boolean)
        If Not Me.ServiceConnectionProxy.IsConnected Then Return False

        If EncoderInfo Is Nothing Then Return False

        Dim result = Await Me.ServiceConnectionProxy.HubProxy.Invoke(Of Encoder1.Core.IEncoderManager.BooleanResult)("SetNowPlaying", EncoderInfo?.Guid, title, artist)
        If result IsNot Nothing Then Return result.Result

        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing on a null result, a reported exception message or a thrown exception,
    ''' otherwise the list; topItemCount is passed unchanged to the hub.
    ''' </summary>
    Public Async Function GetRecentEventsAsync(topItemCount As Integer) As Task(Of List(Of Encoder1.Core.EventLogItem))
        Try
            Dim result = Await Me.ServiceConnectionProxy.HubProxy.Invoke(Of Encoder1.Core.IEncoderManager.ObjectResult(Of List(Of Encoder1.Core.EventLogItem)))("GetRecentEvents", EncoderInfo?.Guid, topItemCount)
            If result Is Nothing Then Return Nothing
            If result.ExceptionMessage > "" Then
                ReportError(Localisation.My.Resources.GeneralResources.ReadingListRecentEventsFromEncoderText, result.ExceptionMessage, True)
                Return Nothing
            End If

            Return result.Result
        Catch ex As Exception
            ReportError(Localisation.My.Resources.GeneralResources.GettingListRecentEventsFromEncoderText, ex, True, False)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
