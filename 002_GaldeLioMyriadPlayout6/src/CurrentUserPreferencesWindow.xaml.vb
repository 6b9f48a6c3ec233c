' Lets a user edit their preferences through working copies instead of editing their stored
' objects directly. The constructor copies each section of the user's preferences that is present
' into a matching preference object owned by the window. These objects are exposed as read-only
' properties for binding. OK copies the values back section by section, warns when a theme
' changed, saves, raises the user's customised notification and sets DialogResult. Cancel copies
' nothing back, so edits reach the user only through OK. CurrentApplicationTheme mirrors its value
' into GeneralPreferences.PlayoutTheme, so changing either changes what OK saves.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6

Public Class CurrentUserPreferencesWindow
Implements INotifyPropertyChanged

#Region "Properties"
    ''' <summary>
    ''' Built with this window and told at the end whether OK or Cancel was clicked.
    ''' </summary>
    Private _WindowWatcher As New GaldeLio.Common6.Metrics.WindowWatcher(Me)

    ''' <summary>
    ''' May be Nothing, and every later access uses null-conditional operators. Without a user the
    ''' window still opens, but nothing is loaded, written back or saved.
    ''' </summary>
    Private _CurrentUser As MyriadUser
    Private _IsMyriadPlayout As Boolean

    ''' <summary>
    ''' Raises PropertyChanged only when the value really changes, so setting the same value twice
    ''' does not refresh the bindings.
    ''' </summary>
    Public Property IsMyriadPlayout As Boolean
        Set(value As Boolean)
            If Not _IsMyriadPlayout.Equals(value) Then
                _IsMyriadPlayout = value
                NotifyPropertyChanged("IsMyriadPlayout")
            End If
        End Set
        Get
            Return _IsMyriadPlayout
        End Get
    End Property

    ''' <summary>
    ''' Each working copy is created with the window and never replaced. Values are copied into and
    ''' out of it field by field, so bindings to the read-only property always see the same
    ''' instance.
    ''' </summary>
    Private _MediaItemPreferences As New MediaItemPreferences

    Public ReadOnly Property MediaItemPreferences As MediaItemPreferences
        Get
            Return _MediaItemPreferences
        End Get
    End Property

    Private _SmoothEditPreferences As New SmoothEditPreferences

    Public ReadOnly Property SmoothEditPreferences As SmoothEditPreferences
        Get
            Return _SmoothEditPreferences
        End Get
    End Property

    Private _PlayerPreferences As New PlayerPreferences

    Public ReadOnly Property PlayerPreferences As PlayerPreferences
        Get
            Return _PlayerPreferences
        End Get
    End Property

    Private _RecorderPreferences As New RecorderPreferences

    Public ReadOnly Property RecorderPreferences As RecorderPreferences
        Get
            Return _RecorderPreferences
        End Get
    End Property

    Private _LayoutPreferences As New LayoutPreferences

    Public ReadOnly Property LayoutPreferences As LayoutPreferences
        Get
            Return _LayoutPreferences
        End Get
    End Property

    Private _LogItemsPreferences As New LogItemPreferences

    Public ReadOnly Property LogItemsPreferences As LogItemPreferences
        Get
            Return _LogItemsPreferences
        End Get
    End Property

    Private _GeneralPreferences As New GeneralPreferences

    Public ReadOnly Property GeneralPreferences As GeneralPreferences
        Get
            Return _GeneralPreferences
        End Get
    End Property

#End Region

#Region "New"
    ''' <summary>
    ''' Only initialises the components and leaves _CurrentUser as Nothing, so OK would save
    ''' nothing. Being private, outside code must use the constructor that takes a user.
    ''' </summary>
    Private Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(ByVal database As MyriadDatabaseBase, ByVal currentUser As MyriadUser, ByVal isMyriadPlayoutMode As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        IsMyriadPlayout = isMyriadPlayoutMode
        ' Keeps the reference rather than a copy, so OK writes straight into this user's
        ' preference objects.
        _CurrentUser = currentUser

        ' Load the preferences
        If _CurrentUser?.Preferences IsNot Nothing Then
            ' Each section is checked separately. A missing section leaves its working copy at its
            ' defaults, and OK skips the same section, so a missing section is never created here.
            With _CurrentUser.Preferences


                ' Media Item Preferences
                If .MediaItems IsNot Nothing Then
                    ' A HomeItemMediaId of 0 counts as unset and is replaced by the start of the
                    ' user's personal media range. The new value is written into the user's own
                    ' object before copying. For example, 0 with a range start of 5000 makes both
                    ' the user's value and the working copy 5000. That change stays in memory even
                    ' if the window is cancelled.
                    With .MediaItems

                        ' Check and then set the default folder selection
                        If .HomeItemMediaId = 0 Then .HomeItemMediaId = _CurrentUser.MyriadPermissions.MediaItems.PersonalMediaRangeStartId

                        ' Set the preferences
                        MediaItemPreferences.AllowMoveByDragDrop = .AllowMoveByDragDrop
                        MediaItemPreferences.PromptDeleteAfterImport = .PromptDeleteAfterImport
                        MediaItemPreferences.HomeItemMediaId = .HomeItemMediaId
                        MediaItemPreferences.PreviewItemsOnDoubleClick = .PreviewItemsOnDoubleClick
                        MediaItemPreferences.PromptShowInExplorerAfterExport = .PromptShowInExplorerAfterExport
                    End With
                End If

                ' Smooth Edit Preferences
                If .SmoothEdit IsNot Nothing Then
                    With .SmoothEdit
                        SmoothEditPreferences.OpenFullEditOnLoad = .OpenFullEditOnLoad
                        SmoothEditPreferences.SetFocusToMediaContentOnLoad = .SetFocusToMediaContentOnLoad
                    End With
                End If

                ' Player Preferences
                If .Players IsNot Nothing Then

                    ' Players
                    With .Players
                        PlayerPreferences.AutoStartPreviewedItems = .AutoStartPreviewedItems
                        PlayerPreferences.AlwaysShowTransportControls = .AlwaysShowTransportControls
                        PlayerPreferences.PreventRunningMediaBeingClosed = .PreventRunningMediaBeingClosed
                        PlayerPreferences.PreventRunningMediaBeingReplaced = .PreventRunningMediaBeingReplaced
                        PlayerPreferences.ShowCurrentVolume = .ShowCurrentVolume
                        PlayerPreferences.ShowLargeCurrentVolume = .ShowLargeCurrentVolume
                        PlayerPreferences.ShowCurrentVolumeMiniPlayers = .ShowCurrentVolumeMiniPlayers
                        PlayerPreferences.ShowLargeCurrentVolumeMiniPlayers = .ShowLargeCurrentVolumeMiniPlayers
                        PlayerPreferences.ShowPictures = .ShowPictures
                        PlayerPreferences.ShowVuBars = .ShowVuBars
                        PlayerPreferences.ShowWaveForm = .ShowWaveForm
                        PlayerPreferences.ShowMediaId = .ShowMediaId
                    End With
                End If

                ' Recorder Preferences
                If .Recorders IsNot Nothing Then
                    With .Recorders
                        RecorderPreferences.UseLevelTrigger = .UseLevelTrigger
                        ' Copied as is, with no range check on either side of the dialog.
                        RecorderPreferences.LevelTriggerPercent = .LevelTriggerPercent
                        RecorderPreferences.ShowVuBars = .ShowVuBars
                        RecorderPreferences.DetailedView = .DetailedView
                        RecorderPreferences.ShowWaveForm = .ShowWaveForm
                    End With

                End If

                ' Layout Preferences
                If .Layout IsNot Nothing Then
                    With .Layout
                        LayoutPreferences.SelectTabOnDragOver = .SelectTabOnDragOver
                        LayoutPreferences.ShowLargeFonts = .ShowLargeFonts
                    End With
                End If

                ' Log Items Preferences
                If .LogItems IsNot Nothing Then
                    With .LogItems
                        LogItemsPreferences.DashboardShowAlbumTitle = .DashboardShowAlbumTitle
                        LogItemsPreferences.DashboardFillEntireItemWithColor = .DashboardFillEntireItemWithColor
                        LogItemsPreferences.DashboardShowItemTypeColors = .DashboardShowItemTypeColors
                        LogItemsPreferences.DashboardShowCustomColors = .DashboardShowCustomColors
                        LogItemsPreferences.DashboardShowCategoryColors = .DashboardShowCategoryColors
                    End With
                End If

                ' General Preferences
                If .General IsNot Nothing Then
                    With .General
                        GeneralPreferences.PlayoutTheme = .PlayoutTheme
                        GeneralPreferences.ScheduleTheme = .ScheduleTheme
                        CurrentApplicationTheme = .PlayoutTheme
                    End With
                End If

            End With
        End If

    End Sub

    ''' <summary>
    ''' Hides Window.Show behind a private member, so code holding this type cannot open the window
    ''' modelessly. This matters because setting DialogResult in OK throws InvalidOperationException
    ''' unless the window was opened with ShowDialog.
    ''' </summary>
    Private Shadows Sub Show()

        MyBase.Show()

    End Sub

#End Region

#Region "Theme"
    Private _CurrentApplicationTheme As TelerikMethods.ThemeEnum

    ''' <summary>
    ''' Any binding that sets this property also updates GeneralPreferences.PlayoutTheme, so the
    ''' theme picked here is the one OK saves.
    ''' </summary>
    Public Property CurrentApplicationTheme As TelerikMethods.ThemeEnum
        Set(value As TelerikMethods.ThemeEnum)
            If Not _CurrentApplicationTheme.Equals(value) Then
                _CurrentApplicationTheme = value
                GeneralPreferences.PlayoutTheme = CurrentApplicationTheme
                NotifyPropertyChanged("CurrentApplicationTheme")
            End If
        End Set
        Get
            Return _CurrentApplicationTheme
        End Get
    End Property


#End Region

#Region "Ok"
    ''' <summary>
    ''' Copies each working section back into the user's matching section, but only where that
    ''' section exists. It then saves, raises the customised notification, reports OK and closes the
    ''' dialog. The order is needed: saving and notifying must come after every copy, or stale
    ''' values would be persisted and announced.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click

        ' Media Item Preferences
        If _CurrentUser?.Preferences?.MediaItems IsNot Nothing Then
            With _CurrentUser?.Preferences?.MediaItems
                .HomeItemMediaId = MediaItemPreferences.HomeItemMediaId
                .AllowMoveByDragDrop = MediaItemPreferences.AllowMoveByDragDrop
                .PromptDeleteAfterImport = MediaItemPreferences.PromptDeleteAfterImport
                .PreviewItemsOnDoubleClick = MediaItemPreferences.PreviewItemsOnDoubleClick
                .PromptShowInExplorerAfterExport = MediaItemPreferences.PromptShowInExplorerAfterExport
            End With
        End If

        ' Smooth Edit Preferences
        If _CurrentUser?.Preferences?.SmoothEdit IsNot Nothing Then
            With _CurrentUser?.Preferences?.SmoothEdit
                .OpenFullEditOnLoad = SmoothEditPreferences.OpenFullEditOnLoad
                .SetFocusToMediaContentOnLoad = SmoothEditPreferences.SetFocusToMediaContentOnLoad
            End With
        End If

        ' Player Preferences
        If _CurrentUser?.Preferences?.Players IsNot Nothing Then

            ' Players
            With _CurrentUser?.Preferences?.Players
                .AutoStartPreviewedItems = PlayerPreferences.AutoStartPreviewedItems
                .AlwaysShowTransportControls = PlayerPreferences.AlwaysShowTransportControls
                .PreventRunningMediaBeingClosed = PlayerPreferences.PreventRunningMediaBeingClosed
                .PreventRunningMediaBeingReplaced = PlayerPreferences.PreventRunningMediaBeingReplaced
                .ShowCurrentVolume = PlayerPreferences.ShowCurrentVolume
                .ShowLargeCurrentVolume = PlayerPreferences.ShowLargeCurrentVolume
                .ShowCurrentVolumeMiniPlayers = PlayerPreferences.ShowCurrentVolumeMiniPlayers
                .ShowLargeCurrentVolumeMiniPlayers = PlayerPreferences.ShowLargeCurrentVolumeMiniPlayers
                .ShowPictures = PlayerPreferences.ShowPictures
                .ShowVuBars = PlayerPreferences.ShowVuBars
                .ShowWaveForm = PlayerPreferences.ShowWaveForm
                .ShowMediaId = PlayerPreferences.ShowMediaId
            End With
        End If

        ' Recorder Preferences
        If _CurrentUser?.Preferences?.Recorders IsNot Nothing Then

            ' Recorders
            With _CurrentUser?.Preferences?.Recorders
                .UseLevelTrigger = RecorderPreferences.UseLevelTrigger
                .LevelTriggerPercent = RecorderPreferences.LevelTriggerPercent
                .ShowVuBars = RecorderPreferences.ShowVuBars
                .DetailedView = RecorderPreferences.DetailedView
                .ShowWaveForm = RecorderPreferences.ShowWaveForm
            End With
        End If

        ' Layout Preferences
        If _CurrentUser?.Preferences?.Layout IsNot Nothing Then
            With _CurrentUser?.Preferences?.Layout
                .SelectTabOnDragOver = LayoutPreferences.SelectTabOnDragOver
                .ShowLargeFonts = LayoutPreferences.ShowLargeFonts
            End With
        End If

        ' Log Items Preferences
        If _CurrentUser?.Preferences?.LogItems IsNot Nothing Then
            With _CurrentUser?.Preferences?.LogItems
                .DashboardShowAlbumTitle = LogItemsPreferences.DashboardShowAlbumTitle
                .DashboardFillEntireItemWithColor = LogItemsPreferences.DashboardFillEntireItemWithColor
                .DashboardShowItemTypeColors = LogItemsPreferences.DashboardShowItemTypeColors
                .DashboardShowCustomColors = LogItemsPreferences.DashboardShowCustomColors
                .DashboardShowCategoryColors = LogItemsPreferences.DashboardShowCategoryColors
            End With
        End If

        ' General Preferences
        If _CurrentUser?.Preferences?.General IsNot Nothing Then
            With _CurrentUser?.Preferences?.General
                If _
                    .PlayoutTheme <> GeneralPreferences.PlayoutTheme _
                    Or .ScheduleTheme <> GeneralPreferences.ScheduleTheme Then

                    ' Informational only: the new themes are still stored below whatever the user
                    ' clicks.
                    MessageBox.Show(My.Resources.PlayoutStringResources.MainColourThemeHasChangedAppliedNextLoginText,
                                    GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)

                End If

                .PlayoutTheme = GeneralPreferences.PlayoutTheme
                .ScheduleTheme = GeneralPreferences.ScheduleTheme
            End With
        End If

        ' Save the user preferences
        _CurrentUser?.Preferences?.SavePreferences(False)

        ' Notify the preference settings have been customised
        _CurrentUser?.TriggerPreferencesCustomised(EventArgs.Empty)

        ' Finish up
        _WindowWatcher.UserClickedOk()
        ' Closes the modal dialog and returns True to the ShowDialog caller.
        DialogResult = True

    End Sub

    ''' <summary>
    ''' Only reports the cancel. No working values are copied back, so they are dropped with the
    ''' window, apart from the HomeItemMediaId default already written into the user's object by the
    ''' constructor.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click

        _WindowWatcher.UserClickedCancel()

    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' The hook runs here because OnSourceInitialized is when the window's native handle first
        ' exists. It is applied only when the dark theme is active.
        If TelerikMethods.Current.IsDarkTheme = True Then BackgroundColourManager.HookWindowForBackground(Me)
    End Sub

#End Region

    Private Sub MediaLibraryWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' WPF bindings format numbers and dates as en-US unless Language is set. Using the current
        ' thread's culture makes bound values follow the user's regional settings.
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

    End Sub

    ''' <summary>
    ''' Callers pass property names as strings, so a misspelt name raises an event that no binding
    ''' matches.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

End Class
