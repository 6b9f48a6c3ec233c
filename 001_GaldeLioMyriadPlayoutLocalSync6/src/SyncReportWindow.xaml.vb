' Dialog that lists every media row in the sync database's t_media table with a localised status
' text and icon. The constructor stores the database and provider and fills the status-to-icon map
' from the window's resources. RefreshReportCommand runs RefreshReportAsync, which rebuilds
' ReportItems on each run.
Option Explicit On
Option Infer Off
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DatabaseCommon
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadSyncCore6
Imports Microsoft.Win32

Public Class SyncReportWindow
	Implements INotifyPropertyChanged


#Region "INotify"

	Public Event PropertyChanged(obj As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

#End Region


	Private _provider As SyncProviderBase
	Private _syncDatabase As SyncDatabase


	''' <summary>
	''' Filled with one icon per ItemSyncStatusEnum value in the constructor, so the lookups in
	''' RefreshReportAsync find their key.
	''' </summary>
	Private _icons As Dictionary(Of ItemSyncStatusEnum, ImageSource) = new dictionary(Of ItemSyncStatusEnum, ImageSource)

	''' <summary>
	''' The provider is kept only to read KeepDeletionsFor when working out deletion dates.
	''' </summary>
	Public Sub New(syncDatabase As SyncDatabase, provider As SyncProviderBase)
		InitializeComponent()

		_syncDatabase = syncDatabase
		_provider = provider

		_icons.Add(ItemSyncStatusEnum.MarkedForDeletion, CType(Resources("MarkedForDeletionIcon"), ImageSource))
		_icons.Add(ItemSyncStatusEnum.Stale, CType(Resources("StaleIcon"), ImageSource))
		_icons.Add(ItemSyncStatusEnum.Syncing, CType(Resources("SyncingIcon"), ImageSource))
		_icons.Add(ItemSyncStatusEnum.Synced, CType(Resources("SyncedIcon"), ImageSource))
		_icons.Add(ItemSyncStatusEnum.ToDelete, CType(Resources("ToDeleteIcon"), ImageSource))
		_icons.Add(ItemSyncStatusEnum.Unknown, CType(Resources("UnknownIcon"), ImageSource))
	End Sub
	Private _ReportItems As ObjectModel.ObservableCollection(Of MediaSyncReportItem)
	Public Property ReportItems As ObjectModel.ObservableCollection(Of MediaSyncReportItem)
		Get
			Return _ReportItems
		End Get
		Set(value As ObjectModel.ObservableCollection(Of MediaSyncReportItem))
			' Assigning the instance already held raises no notification. A new collection from
			' RefreshReportAsync always differs from the current one, so the bound list is
			' redrawn.
			If _ReportItems Is Nothing OrElse Not _ReportItems.Equals(value) Then
				_ReportItems = value
				NotifyPropertyChanged(NameOf(ReportItems))
			End If
		End Set
	End Property

	''' <summary>
	''' Runs the Async Sub without awaiting it, so RefreshReportAsync catches its own errors.
	''' </summary>
	Private _RefreshReportCommand As New Prism.Commands.DelegateCommand(AddressOf RefreshReportAsync)
	Public ReadOnly Property RefreshReportCommand As Prism.Commands.DelegateCommand
		Get
			Return _RefreshReportCommand
		End Get
	End Property

	Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
		DialogResult = True
	End Sub
	Protected Overrides Sub OnSourceInitialized(e As EventArgs)
		MyBase.OnSourceInitialized(e)
		' Overriding OnSourceInitialized means the window handle exists before it is hooked for
		' the dark-theme background.
		If TelerikMethods.Current.IsDarkTheme Then
			BackgroundColourManager.HookWindowForBackground(Me)
		End If
	End Sub

	Public Async Sub RefreshReportAsync()
		' Declared outside the Try, so rows read before a failure are still shown.
		Dim reportItems As New List(Of MediaSyncReportItem)
		Try

			Using waitCursor As New WaitCursor
				Using connection As SQLite.SQLiteConnection = Await _syncDatabase.OpenConnectionAsync
					Using command As New SQLite.SQLiteCommand("SELECT [MediaId],[Status],[LastCheckedUtc],[LastSyncedUtc] FROM [t_media] ORDER BY [MediaId]", connection)
						Using reader As SQLite.SQLiteDataReader = CType(Await command.ExecuteReaderAsync, SQLite.SQLiteDataReader)
							Do While Await reader.ReadAsync
								Dim item As New MediaSyncReportItem
								item.MediaId = CInt(reader("MediaId"))

								' With Option Infer off, status is typed Object, so each
								' comparison below works on the raw column value.
								Dim status = reader("Status")
								Dim lastChecked As Date
								Dim lastSynced As Date
								' A row whose status matches none of these branches is still
								' added, with no status text or icon.
								If status = ItemSyncStatusEnum.MarkedForDeletion Then
									If Date.TryParse(CStr(reader("LastCheckedUtc")), lastChecked) Then
										' The deletion date is the last check time plus
										' KeepDeletionsFor. For example, a row checked at 10:00
										' UTC with a seven-day keep period shows 10:00 UTC seven
										' days later, converted to local time.
										item.Status = String.Format(MyriadSyncCore6.My.Resources.SyncResources.WillBeDeletedOnValueText, lastChecked.Add(_provider.KeepDeletionsFor).ToLocalTime.ToString)
									Else
										item.Status = MyriadSyncCore6.My.Resources.SyncResources.MarkedForDeletionText
									End If
									item.Icon = _icons(ItemSyncStatusEnum.MarkedForDeletion)

								ElseIf status = ItemSyncStatusEnum.Stale Then
									item.Status = MyriadSyncCore6.My.Resources.SyncResources.StaleText
									item.Icon = _icons(ItemSyncStatusEnum.Stale)

								ElseIf status = ItemSyncStatusEnum.Synced Then
									' A missing or unparsable sync time falls back to the plain
									' synced text with no date.
									If Date.TryParse(CStr(reader("LastSyncedUtc")), lastSynced) Then
										item.Status = String.Format(MyriadSyncCore6.My.Resources.SyncResources.SyncedAtValueText, lastSynced.ToLocalTime.ToString)
									Else
										item.Status = MyriadSyncCore6.My.Resources.SyncResources.SyncedText
									End If

									item.Icon = _icons(ItemSyncStatusEnum.Synced)

								ElseIf status = ItemSyncStatusEnum.Syncing Then
									item.Status = MyriadSyncCore6.My.Resources.SyncResources.SyncingText
									item.Icon = _icons(ItemSyncStatusEnum.Syncing)

								ElseIf status = ItemSyncStatusEnum.ToDelete Then
									item.Status = MyriadSyncCore6.My.Resources.SyncResources.WillBeDeletedText
									item.Icon = _icons(ItemSyncStatusEnum.ToDelete)

								ElseIf status = ItemSyncStatusEnum.Unknown Then
									item.Status = Localisation.My.Resources.GeneralResources.UnknownText
									item.Icon = _icons(ItemSyncStatusEnum.Unknown)

								End If

								reportItems.Add(item)
							Loop
						End Using
					End Using
				End Using
			End Using
		Catch ex As Exception
			' The error is reported with a False argument, and execution goes on to publish
			' whatever was collected.
			___BRDebug.ReportError(MyriadSyncCore6.My.Resources.SyncResources.DisplayingTheSyncReportErrorText, ex, False)
		End Try
		' This runs on success and on failure, so the report is replaced even when it ends up
		' empty.
		Me.ReportItems = New ObjectModel.ObservableCollection(Of MediaSyncReportItem)(reportItems)
	End Sub

End Class
