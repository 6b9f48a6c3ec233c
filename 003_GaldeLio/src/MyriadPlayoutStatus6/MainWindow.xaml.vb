' Main window code-behind that owns a StatusViewModel and rebuilds it from persisted application
' settings. LoadSettings shuts down and clears the existing connections, restores grid mode and
' the version of an optional comparison executable, re-adds each stored connection, and optionally
' starts them. The menu handlers for editing connections and for setting or clearing the
' comparison executable update settings, write them to file and then call LoadSettings, so the
' view model reflects each change. Window state is restored on load and saved on closing, and
' closing the window shuts down the whole application.
Imports Prism.Commands
Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.Common6

Namespace MyriadPlayoutStatus6

Public Class MainWindow

    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Used by the ViewModel setter so bindings to ViewModel refresh when it is replaced.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.ViewModel = New StatusViewModel

        ' Runs after ViewModel is assigned, because LoadSettings returns immediately while
        ' ViewModel is Nothing.
        LoadSettings()
    End Sub


    Private _ViewModel As StatusViewModel
    Public Property ViewModel As StatusViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As StatusViewModel)
            ' Notifies only on a real change by Equals, but while the field is still Nothing every
            ' assignment notifies, even of Nothing.
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' With startConnections False the list is rebuilt without starting it; every call in this
    ''' window uses the default True.
    ''' </summary>
    Private Sub LoadSettings(Optional startConnections As Boolean = True)
        If ViewModel Is Nothing Then
            Return
        End If

        ' Existing connections are shut down before the list is cleared, and both comparison
        ' fields are reset, so an unreadable executable leaves them Nothing rather than stale.
        ViewModel.ShutdownConnections()
        ViewModel.MyriadConnections.Clear()
        ViewModel.ComparisonAssemblyVersion = Nothing
        ViewModel.ComparisonAssemblyPath = Nothing

        ViewModel.GridMode = My.Settings.ViewGridMode

        ' '> ""' is a string comparison that is true for any non-empty path, so the file is read
        ' only when a path is set and exists.
        If My.Application.Settings.ComparisonAssemblyPath > "" AndAlso File.Exists(My.Application.Settings.ComparisonAssemblyPath) Then
            Try
                Dim comparisonAssemblyInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(My.Application.Settings.ComparisonAssemblyPath)
                If comparisonAssemblyInfo IsNot Nothing Then
                    Dim comparisonVersion As New Version
                    If Version.TryParse(comparisonAssemblyInfo.FileVersion, comparisonVersion) Then
                        ViewModel.ComparisonAssemblyVersion = comparisonVersion
                        ViewModel.ComparisonAssemblyPath = My.Application.Settings.ComparisonAssemblyPath
                    End If
                End If
            Catch ex As Exception

            End Try
        End If

        If My.Application.Settings.ConnectionSettings IsNot Nothing Then
            For Each settings In My.Application.Settings.ConnectionSettings
                If settings IsNot Nothing Then
                    ViewModel.AddConnection(settings)
                End If
            Next

        End If

        If startConnections Then
            ViewModel.StartupConnectionsAsync()
        End If

    End Sub


    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' Hooked only under the dark theme, and here because the window's source exists by this
        ' point.
        If Common6.UI.TelerikMethods.Current.IsDarkTheme Then
            Common6.UI.BackgroundColourManager.HookWindowForBackground(Me)
        End If

    End Sub


    Private Sub Me_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        HelperWpf.SetFrameworkElementCulture(Me)
        Me.WindowState = My.Settings.MainWindowState
    End Sub

    Private ReadOnly _ExitCommand As New Prism.Commands.DelegateCommand(AddressOf ExitApplication)

    Public ReadOnly Property ExitCommand As Prism.Commands.DelegateCommand
        Get
            Return Me._ExitCommand
        End Get
    End Property

    Private Sub ExitApplication()
        Me.Close()
    End Sub

    Private Sub ComputersMenuItemEditConnectionsMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles EditConnectionsMenuItem.Click
        ' The dialog gets a new list of the current connections' Settings. On OK the stored list
        ' is replaced wholesale by the dialog's Connections, saved, and the view model is rebuilt.
        Dim editConnectionsWindow As New EditConnectionsWindow(ViewModel.MyriadConnections.Select(Function(i) i.Settings).ToList()) With {.Owner = Me}
        If editConnectionsWindow.ShowDialog() Then
            My.Application.Settings.ConnectionSettings.Clear()
            For Each p As Connection.Settings In editConnectionsWindow.Connections
                My.Application.Settings.ConnectionSettings.Add(p)
            Next
            My.Application.Settings.WriteSettingsToFile()

            LoadSettings()
        End If

    End Sub

    Private Sub ClearComparisonExeMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ClearComparisonExeMenuItem.Click
        My.Application.Settings.ComparisonAssemblyPath = ""

        ' Save errors are ignored; LoadSettings still runs from the in-memory setting, which is
        ' already cleared.
        Try
            My.Application.Settings.WriteSettingsToFile()
        Catch ex As Exception

        End Try

        LoadSettings()
    End Sub

    Private Sub SetComparisonExeMenuItem_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles SetComparisonExeMenuItem.Click
        Dim openFileDialog As New Microsoft.Win32.OpenFileDialog
        With openFileDialog
            .FileName = My.Application.Settings.ComparisonAssemblyPath
            If .FileName > "" Then
                .InitialDirectory = Path.GetFullPath(.FileName)
            Else
                .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            End If

            .DefaultExt = ".exe"
            .Filter = "Executable files (.exe)|*.exe"
            ' ShowDialog returns a nullable Boolean, so cancelling (False or Nothing) leaves
            ' settings untouched.
            If .ShowDialog = True Then

                Dim comparisonExePath As String = openFileDialog.FileName
                My.Application.Settings.ComparisonAssemblyPath = comparisonExePath
                Try
                    My.Application.Settings.WriteSettingsToFile()
                Catch ex As Exception

                End Try
                LoadSettings()

            End If

        End With

    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Saved here and read back in Me_Loaded to restore the window state.
        My.Settings.MainWindowState = Me.WindowState
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        ' The application's own shutdown runs before WPF is told to shut down.
        My.Application.ShutdownApplication()
        Application.Current.Shutdown()
    End Sub
End Class

End Namespace
