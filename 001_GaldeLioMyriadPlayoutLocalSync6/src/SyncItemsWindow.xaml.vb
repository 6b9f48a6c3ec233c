' Code-behind for a dialog that edits one sync item, either a media ID range or a media type
' group, through a view model set by the caller. Setting ViewModel copies the model's item type
' into SyncItemType. Changing SyncItemType swaps in a new model of the matching kind. OK checks
' the edited model against the items of the owning LocalSyncSettingsWindow and closes with a true
' result only if no conflict is found.
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.MyriadSyncCore6.Ui

Public Class SyncItemsWindow
	Implements ComponentModel.INotifyPropertyChanged

	Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
	End Sub
	Public Sub New()
		' This call is required by the designer.
		InitializeComponent()
		' Only the two group kinds this dialog can edit are offered as choices.
		Dim groupTypes As New List(Of EnumerationExtension.EnumerationMember)
		groupTypes.Add(New EnumerationExtension.EnumerationMember(SyncItemTypesEnum.ItemRange))
		groupTypes.Add(New EnumerationExtension.EnumerationMember(SyncItemTypesEnum.MediaType))
		Me.AvailableGroupTypes = groupTypes

		' Add any initialization after the InitializeComponent() call.
	End Sub
	Private _viewModel As MediaSyncItemsViewModel
	Public Property ViewModel As MediaSyncItemsViewModel
		Get
			Return Me._viewModel
		End Get
		Set(value As MediaSyncItemsViewModel)
			If Me._viewModel Is Nothing OrElse Not Me._viewModel.Equals(value) Then
				Me._viewModel = value
				Me.NotifyPropertyChanged("ViewModel")

				' This must come after the field is assigned, because the SyncItemType setter
				' reads ViewModel.Model. Since the setter sees a model that already has the
				' matching type, the model is kept rather than replaced.
				Me.SyncItemType = Me._viewModel.Model.SyncItemType

			End If
		End Set
	End Property
	''' <summary>
	''' The default is MediaType, so assigning a view model whose model is MediaType raises no
	''' change here.
	''' </summary>
	Private _SyncItemType As SyncItemTypesEnum = SyncItemTypesEnum.MediaType
	Public Property SyncItemType As SyncItemTypesEnum
		Get
			Return Me._SyncItemType
		End Get
		Set(value As SyncItemTypesEnum)
			If Not Me._SyncItemType.Equals(value) Then
				Me._SyncItemType = value
				' A new model is created only when its kind differs from the current one.
				' Switching kinds therefore throws away whatever was entered under the other kind.
				Select Case Me._SyncItemType
					Case SyncItemTypesEnum.ItemRange
						If ViewModel.Model.SyncItemType <> SyncItemTypesEnum.ItemRange Then
							ViewModel.Model = New MediaSyncGroupMediaRange
						End If
					Case SyncItemTypesEnum.MediaType
						If ViewModel.Model.SyncItemType <> SyncItemTypesEnum.MediaType Then
							ViewModel.Model = New MediaSyncGroupMediaType
						End If
				End Select
				Me.NotifyPropertyChanged("SyncItemType")

			End If
		End Set
	End Property
	Private _AvailableGroupTypes As System.Collections.IList
	Public Property AvailableGroupTypes As System.Collections.IList
		Get
			Return Me._AvailableGroupTypes
		End Get
		Set(value As System.Collections.IList)
			If Me._AvailableGroupTypes Is Nothing OrElse Not Me._AvailableGroupTypes.Equals(value) Then
				Me._AvailableGroupTypes = value
				Me.NotifyPropertyChanged("AvailableGroupTypes")
			End If
		End Set
	End Property

	Public ReadOnly Property MaxMediaId As Integer
		Get
			' The null-conditional operator covers a missing engine. If there is no engine or no
			' database, the value falls back to 99999999.
			If SyncAppContext.Current.SyncEngine?.MyriadDatabase IsNot Nothing Then
				Return CInt(SyncAppContext.Current.SyncEngine.MyriadDatabase.MaxMediaId)
			Else
				Return 99999999
			End If
		End Get
	End Property
	Private Sub OkButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OkButton.Click
		Select Case SyncItemType
			Case SyncItemTypesEnum.ItemRange
				' The model is taken to be a range because the SyncItemType setter keeps the
				' model's kind in step with the chosen type.
				Dim groupRange As MediaSyncGroupMediaRange = ViewModel.Model
				If groupRange.MediaStartID > groupRange.MediaEndID Then
					MessageBox.Show(My.Resources.SyncResources.TheMediaStartIDIsGreaterThanTheMediaEndIDText, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
					Return
				End If
				' The owner must be a LocalSyncSettingsWindow, because its SyncItems supplies the
				' existing groups to check against.
				Dim ownerWindow As LocalSyncSettingsWindow = TryCast(Me.Owner, LocalSyncSettingsWindow)
				Dim existingRanges As List(Of MediaSyncGroupMediaRange) = Nothing
				If ownerWindow.SyncItems IsNot Nothing Then
					existingRanges = (From m In ownerWindow.SyncItems Where m.Model.SyncItemType = SyncItemTypesEnum.ItemRange Select TryCast(m.Model, MediaSyncGroupMediaRange)).ToList()
				End If

				' The new range is rejected if either of its ends lies inside another range, or if
				' another range's start lies inside it. The GUID test skips the item being edited.
				' For example, 100–400 against an existing 150–300 fails on the third test alone,
				' because 150 lies inside 100–400.
				If existingRanges IsNot Nothing AndAlso (From r In existingRanges Where Not r.GUID.Equals(groupRange.GUID) AndAlso (IsInRange(groupRange.MediaStartID, r.MediaStartID, r.MediaEndID) Or IsInRange(groupRange.MediaEndID, r.MediaStartID, r.MediaEndID) Or IsInRange(r.MediaStartID, groupRange.MediaStartID, groupRange.MediaEndID))).ToList().Count > 0 Then
					MessageBox.Show(My.Resources.BackupResources.YouCannotHaveOverlappingMediaIdRangesErrorText, Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
					Return
				End If
			Case SyncItemTypesEnum.MediaType
				Dim groupType As MediaSyncGroupMediaType = ViewModel.Model
				Dim existingGroups As List(Of MediaSyncGroupMediaType) = Nothing
				If TryCast(Me.Owner, LocalSyncSettingsWindow).SyncItems IsNot Nothing Then
					existingGroups = (From m In TryCast(Me.Owner, LocalSyncSettingsWindow).SyncItems Where m.Model.SyncItemType = SyncItemTypesEnum.MediaType Select TryCast(m.Model, MediaSyncGroupMediaType)).ToList()
				End If
				' Only one group is allowed per media item type, again leaving out the item being
				' edited, matched by its GUID.
				If existingGroups IsNot Nothing AndAlso (From g In existingGroups Where g.GUID <> Me.ViewModel.Model.GUID AndAlso groupType.MediaItemType = g.MediaItemType).ToList().Count > 0 Then
					MessageBox.Show(My.Resources.SyncResources.CannotHaveMultipleItemsOfSameMediaItemTypeText, Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
					Return
				End If
		End Select
		' This line is reached only after validation passes. Setting DialogResult closes the
		' dialog and makes ShowDialog return True.
		Me.DialogResult = True
	End Sub

	Private Sub CancelButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
		Me.DialogResult = False
	End Sub
	Private Sub SyncItemsWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		' The window's language is taken from the thread culture, so bindings format values for
		' that culture instead of WPF's default en-US.
		Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
		HelperWpf.RemoveWindowControlBoxes(Me)
	End Sub
	Protected Overrides Sub OnSourceInitialized(e As System.EventArgs)
		MyBase.OnSourceInitialized(e)
		' This runs after the base call, so the window's native source already exists. The
		' background hook is applied only in the dark theme.
		If TelerikMethods.Current.IsDarkTheme Then
			BackgroundColourManager.HookWindowForBackground(Me)
		End If
	End Sub
End Class
