' Lets the user add, edit and remove computer connections in a dialog that works on its own copies
' of the settings passed to the constructor. Connections and SelectedConnection are exposed with
' change notification. The add, edit and remove commands either open SettingsWindow as a child
' dialog or change the collection. They then move the selection and scroll to the affected entry.
' Computer addresses are kept distinct, ignoring case, so an add or edit that would duplicate one
' selects the existing entry and shows a message instead.
Imports System.Collections.ObjectModel
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadPlayoutStatus6.Connection
Imports Prism.Commands
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace MyriadPlayoutStatus6
Public Class EditConnectionsWindow
	Implements INotifyPropertyChanged
	Private ReadOnly _WindowWatcher As New WindowWatcher(Me)

#Region "INotifyPropertyChange Implementation"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub
#End Region
#Region "Current Connection"
	Private _SelectedConnection As Connection.Settings
	Public Property SelectedConnection As Connection.Settings
		Get
			Return Me._SelectedConnection
		End Get
		Set(value As Connection.Settings)
			' Assigns whenever nothing is selected yet, otherwise only when the value differs. It
			' then asks bound controls to re-query the commands' CanExecute, since editing needs a
			' non-Nothing settings object.
			If Me._SelectedConnection Is Nothing OrElse Not Me._SelectedConnection.Equals(value) Then
				Me._SelectedConnection = value
				Me.NotifyPropertyChanged(NameOf(Me.SelectedConnection))
                Me.EditConnectionCommand.RaiseCanExecuteChanged()
                Me.RemoveSelectedComputersCommand.RaiseCanExecuteChanged()
            End If
		End Set
	End Property
#End Region

	Public ReadOnly Property AddNewConnectionCommand As DelegateCommand = New DelegateCommand(AddressOf Me.AddConnection)
	''' <summary>
	''' Opens SettingsWindow on a fresh Settings object and returns with no change if the dialog is
	''' not accepted. Example: with an entry whose address is "studio1", entering "STUDIO1" matches
	''' it, so that entry is selected and a message names its caption. Otherwise the new entry is
	''' appended, selected and scrolled into view.
	''' </summary>
	Private Sub AddConnection()
		Dim ConnectionSettings As New Connection.Settings()
		If Not (New SettingsWindow() With {
			.Owner = Me,
			.ConnectionSettings = ConnectionSettings
		}).ShowDialog() Then
			Return
		End If
		Dim Existing As Connection.Settings = Me._Connections.
			FirstOrDefault(Function(i) i.ComputerAddress.Equals(ConnectionSettings.ComputerAddress, StringComparison.CurrentCultureIgnoreCase))
		If Existing IsNot Nothing Then
			Me.SelectedConnection = Existing 'select it instead
			Me.ConnectionsListView.ScrollIntoView(Existing)
			MessageBox.Show(String.Format(Localisation.My.Resources.GeneralResources.ValueAlreadyInComputersListText, Existing.Caption), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
		Else
			Me._Connections.Add(ConnectionSettings)
			Me.SelectedConnection = ConnectionSettings
			Me.ConnectionsListView.ScrollIntoView(ConnectionSettings)
		End If
	End Sub

	Public ReadOnly Property EditConnectionCommand As DelegateCommand(Of Connection.Settings) = New DelegateCommand(Of Connection.Settings)(AddressOf Me.ExecuteEditConnection, AddressOf Me.CanExecuteEditConnection)
	Private Function CanExecuteEditConnection(settings As Connection.Settings) As Boolean
		Return settings IsNot Nothing
	End Function
	''' <summary>
	''' Edits a copy, so a cancelled dialog leaves the original untouched. The duplicate check skips
	''' the edited entry itself by reference, so saving with an unchanged address passes. Changing
	''' it to another entry's address, ignoring case, selects that entry, shows the message and
	''' discards the edit. Only Caption and ComputerAddress are copied back onto the original
	''' object, which stays where it is in the collection.
	''' </summary>
	Private Sub ExecuteEditConnection(settings As Connection.Settings)
		'we pass a clone of the current settings object...
		If settings IsNot Nothing Then
			Dim EditedSettings As New Connection.Settings() With {
				.Caption = settings.Caption,
				.ComputerAddress = settings.ComputerAddress
			}
			Dim wind As New SettingsWindow() With {
			.Owner = Me,
			.ConnectionSettings = EditedSettings
			}
			If wind.ShowDialog() Then
				Dim Existing As Connection.Settings = Me._Connections.
					FirstOrDefault(Function(i) i IsNot settings AndAlso i.ComputerAddress.Equals(EditedSettings.ComputerAddress, StringComparison.CurrentCultureIgnoreCase))
				If Existing IsNot Nothing Then
					Me.SelectedConnection = Existing 'select it instead
					Me.ConnectionsListView.ScrollIntoView(Existing)
					MessageBox.Show(String.Format(Localisation.My.Resources.GeneralResources.ValueAlreadyInComputersListText, Existing.Caption), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
					Return
				End If
				'and if it's changed, then update the original
				settings.Caption = EditedSettings.Caption
				settings.ComputerAddress = EditedSettings.ComputerAddress
			End If
		End If
	End Sub

	Private _Connections As ObservableCollection(Of Connection.Settings)
	Public Property Connections As ObservableCollection(Of Connection.Settings)
		Get
			Return Me._Connections
		End Get
		Set(value As ObservableCollection(Of Connection.Settings))
			If Me._Connections Is Nothing OrElse Not Me._Connections.Equals(value) Then
				Me._Connections = value
				Me.NotifyPropertyChanged(NameOf(Me.Connections))
			End If
		End Set
	End Property

	Public ReadOnly Property RemoveSelectedComputersCommand As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf RemoveSelectedComputers)
	''' <summary>
	''' The items are cast to Settings and copied to an array before removal, so the loop does not
	''' enumerate a list that removals from Connections could change. Afterwards the selection moves
	''' to the last remaining entry, or to Nothing when the list is now empty.
	''' </summary>
	Private Sub RemoveSelectedComputers(items As Object)
        If items IsNot Nothing Then
            'remove selected computers from list
            Dim itemsAsArray As Settings() = CType(items, IList).Cast(Of Settings).ToArray
            If itemsAsArray.Count <> 0 Then
                For Each ThisComputer As Settings In itemsAsArray
                    Me.Connections.Remove(ThisComputer)
                Next
                Me.SelectedConnection = Me.Connections.LastOrDefault()
            End If
        End If
    End Sub

	''' <summary>
	''' Copies the address and caption of each passed Settings into new objects, so adding, editing
	''' or removing here never touches the caller's list or its items.
	''' </summary>
	Public Sub New(connections As List(Of Connection.Settings))
		' This call is required by the designer.
		Me.InitializeComponent()

        'store current list from the StatusApplicationSettings object
        Dim ConnectionsList As New List(Of Connection.Settings)
        For Each ThisConnection As Connection.Settings In connections
            ConnectionsList.Add(New Connection.Settings() With {
                .ComputerAddress = ThisConnection.ComputerAddress,
                .Caption = ThisConnection.Caption})
        Next

        'set up observeable collection so we can update the display
        Me.Connections = New ObservableCollection(Of Settings)(ConnectionsList)
	End Sub

	Protected Overrides Sub OnSourceInitialized(e As EventArgs)
		MyBase.OnSourceInitialized(e)
		' The background hook is applied only for the dark theme. It runs here because the
		' window's native handle exists once the source is initialized.
		If TelerikMethods.Current.IsDarkTheme Then
			GaldeLio.Common6.UI.BackgroundColourManager.HookWindowForBackground(Me)
		End If
	End Sub

	Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		HelperWpf.SetFrameworkElementCulture(Me)
	End Sub

	Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
		Me._WindowWatcher.UserClickedCancel()
	End Sub

	Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
		Me._WindowWatcher.UserClickedOk()
		' Setting DialogResult closes the dialog and makes ShowDialog return True.
		Me.DialogResult = True
	End Sub

	Private Sub ConnectionsListView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles ConnectionsListView.MouseDoubleClick
		' SelectedItem is Nothing when no row is selected, and ExecuteEditConnection ignores
		' Nothing.
		Me.ExecuteEditConnection(CType(ConnectionsListView.SelectedItem, Settings))
	End Sub

End Class
End Namespace
