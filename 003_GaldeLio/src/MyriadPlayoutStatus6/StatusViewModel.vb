' Holds the live connection objects shown by the status view, along with a comparison assembly
' version and a grid-mode flag, and raises PropertyChanged for bindings. Connections are added one
' settings object at a time. StartupConnectionsAsync starts them together on the thread pool, and
' ShutdownConnections stops them in turn. The grid flag is also written to the application's user
' settings whenever it changes.
Imports GaldeLio.MyriadPlayoutStatus6.Connection
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading.Tasks
Imports GaldeLio.Common6.Metrics

Namespace MyriadPlayoutStatus6
Public Class StatusViewModel
	Implements INotifyPropertyChanged
#Region "INotifyPropertyChange Implementation"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub
#End Region

#Region "Connection Settings"
	Private _MyriadConnections As ObservableCollection(Of MyriadConnection)
	Public Property MyriadConnections As ObservableCollection(Of MyriadConnection)
		Get
			If Me._MyriadConnections Is Nothing Then
				Me._MyriadConnections = New ObservableCollection(Of MyriadConnection)
			End If
			Return Me._MyriadConnections
		End Get
		Set(value As ObservableCollection(Of MyriadConnection))
			If Me._MyriadConnections Is Nothing OrElse Not Me._MyriadConnections.Equals(value) Then
				Me._MyriadConnections = value
				Me.NotifyPropertyChanged(NameOf(Me.MyriadConnections))
			End If
		End Set
    End Property

	Public Function AddConnection(settings As Settings) As Boolean
		' Rejects a missing settings object or a blank address by returning False. The comparison
		' version current at this moment is copied onto the new connection; the version setter
		' does not update connections already added.
		If String.IsNullOrWhiteSpace(settings?.ComputerAddress) Then
			Return False
		End If
		Me.MyriadConnections.Add(New MyriadConnection(settings) With {.ComparisonVersion = Me.ComparisonAssemblyVersion})
        Return True
    End Function

#Region "Combare Assembly Settings"
    Private _ComparisonAssemblyVersion As Version
	Public Property ComparisonAssemblyVersion As Version
		Get
			Return Me._ComparisonAssemblyVersion
		End Get
		Set(value As Version)
			If Me._ComparisonAssemblyVersion Is Nothing OrElse Not Me._ComparisonAssemblyVersion.Equals(value) Then
				Me._ComparisonAssemblyVersion = value
				Me.NotifyPropertyChanged(NameOf(Me.ComparisonAssemblyVersion))
				' HasComparisonAssemblyVersion is derived from this value, so it is notified
				' alongside it.
				Me.NotifyPropertyChanged(NameOf(Me.HasComparisonAssemblyVersion))
			End If
		End Set
	End Property

	Public ReadOnly Property HasComparisonAssemblyVersion As Boolean
		Get
			Return Me.ComparisonAssemblyVersion IsNot Nothing
		End Get
	End Property

	Private _ComparisonAssemblyPath As String
	Public Property ComparisonAssemblyPath As String
		Get
			Return Me._ComparisonAssemblyPath
		End Get
		Set(value As String)
			If Me._ComparisonAssemblyPath Is Nothing OrElse Not Me._ComparisonAssemblyPath.Equals(value) Then
				Me._ComparisonAssemblyPath = value
				Me.NotifyPropertyChanged(NameOf(Me.ComparisonAssemblyPath))
			End If
		End Set
	End Property
#End Region

	Friend Sub ShutdownConnections()
		' Shutdowns run one after another on the calling thread.
		For Each Connection As MyriadConnection In Me.MyriadConnections
			Connection.Shutdown()
		Next
	End Sub

    Private _GridMode As Boolean
    Public Property GridMode As Boolean
		Get
            Return Me._GridMode
		End Get
        Set(value As Boolean)
            If Not Me._GridMode.Equals(value) Then
                Me._GridMode = value
                ' Persisting is best effort: a failed save is ignored and the change is still
                ' announced.
                Try
                    My.Settings.ViewGridMode = Me._GridMode
                    My.Settings.Save()
                Catch ex As Exception

                End Try
                Me.NotifyPropertyChanged(NameOf(Me.GridMode))
            End If
        End Set
    End Property
#End Region

	''' <summary>
	''' As an Async Sub, this cannot be awaited by callers; it returns at the Await while the
	''' startups keep running. Each Startup runs on its own thread-pool task, so connections start
	''' concurrently. The For Each variable is captured per iteration, so every lambda gets its own
	''' connection.
	''' </summary>
	Public Async Sub StartupConnectionsAsync()
		Dim TaskList As New List(Of Task)
		For Each ThisConnection As MyriadConnection In Me.MyriadConnections
            Dim NewTask As Task = Task.Run(Sub() ThisConnection.Startup())
			TaskList.Add(NewTask)
		Next
        'wait for connections to finish
        Await Task.WhenAll(TaskList)
    End Sub

End Class
End Namespace
