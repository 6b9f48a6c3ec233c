' Backs a WPF dialog for editing one connection's Settings, which it exposes through
' ConnectionSettings for binding. The OK handler checks the entered address and caption. On the
' first failed check it shows a warning and leaves the dialog open. When every check passes it
' sets DialogResult to True. The window watcher is told about OK before validation runs, so the
' click is recorded even when validation rejects the input.
Namespace MyriadPlayoutStatus6.Connection
	Public Class SettingsWindow
		Implements ComponentModel.INotifyPropertyChanged


#Region " Notify Property Changed "
		Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
		Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
			RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
		End Sub
#End Region

#Region " Objects "
		Private ReadOnly _WindowWatcher As New Common6.Metrics.WindowWatcher(Me)
#End Region

#Region " Properties "
		Private _ConnectionSettings As Settings
		Public Property ConnectionSettings As Settings
			Get
				' The getter creates an empty Settings on first read, so bindings and the OK
				' checks never see Nothing.
				If _ConnectionSettings Is Nothing Then _ConnectionSettings = New Settings
				Return _ConnectionSettings
			End Get
			Set(value As Settings)
				' While the backing field is Nothing, any assignment is stored and notified. After
				' that, only a value that differs by Equals raises PropertyChanged.
				If _ConnectionSettings Is Nothing OrElse Equals(_ConnectionSettings, value) = False Then
					_ConnectionSettings = value
					NotifyPropertyChanged("ConnectionSettings")
				End If
			End Set
		End Property
#End Region

#Region " Flicker Control "
		Protected Overrides Sub OnSourceInitialized(e As EventArgs)
			MyBase.OnSourceInitialized(e)
			' The background hook is applied only under the dark theme. With the light theme the
			' window keeps its default background.
			If Common6.UI.TelerikMethods.Current.IsDarkTheme = True Then
				Common6.UI.BackgroundColourManager.HookWindowForBackground(Me)
			End If

		End Sub
#End Region

#Region " Language "
		Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
			' WPF formats bound values in en-US unless Language is set, so this makes numbers and
			' dates follow the current thread culture.
			Language = System.Windows.Markup.XmlLanguage.GetLanguage(Threading.Thread.CurrentThread.CurrentCulture.Name)
		End Sub
#End Region

#Region " Cancel and OK buttons "

		Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
			_WindowWatcher.UserClickedCancel()
		End Sub

		Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
			_WindowWatcher.UserClickedOk()

			With ConnectionSettings
				If String.IsNullOrWhiteSpace(.ComputerAddress) Then
					MessageBox.Show(Localisation.My.Resources.GeneralResources.YouMustEnterValidAddressWithNoSpacesText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
					Return
				End If
				' An address with an inner space, such as "pc 1", is rejected with the same
				' message as an empty one.
				If .ComputerAddress.Contains(" ") Then
					MessageBox.Show(Localisation.My.Resources.GeneralResources.YouMustEnterValidAddressWithNoSpacesText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
					Return
				End If
				If String.IsNullOrWhiteSpace(.Caption) Then
					MessageBox.Show(Localisation.My.Resources.GeneralResources.YouHaveNotEnteredValidCaptionText, ___BRGeneral.GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
					Return
				End If
			End With
			' Assigning DialogResult closes a window opened with ShowDialog, and ShowDialog then
			' returns True.
			DialogResult = True
		End Sub

#End Region

	End Class

End Namespace
