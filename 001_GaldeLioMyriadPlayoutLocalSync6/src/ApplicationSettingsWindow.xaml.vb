' A settings dialog that receives two settings objects at construction and exposes them as
' properties that raise change notifications for binding. OK saves the shared settings, then
' awaits the asynchronous save of the local sync settings, and only then closes with a true
' result. Cancel closes with a false result without calling either save. When the dark theme is
' active, the window is hooked for its background once its native source exists.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6

Public Class ApplicationSettingsWindow
    Implements INotifyPropertyChanged

#Region "Property Changed"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

    Sub New(sharedSettings As SharedSettings, localSyncSettings As LocalSyncSettings)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.SharedSettings = sharedSettings
        Me.LocalSyncSettings = localSyncSettings
    End Sub

    Public ReadOnly Property WindowTitle As String
        Get
            Return My.Resources.PlayoutStringResources.MyriadPlayoutLocalSyncAppSettingsWindowTitleText
        End Get
    End Property

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Me.DialogResult = False
    End Sub

    Public Property SharedSettings As SharedSettings
        Get
            Return _SharedSettings
        End Get
        Set(value As SharedSettings)
            ' The first assignment always notifies because the field starts as Nothing; after
            ' that, notification happens only when Equals reports a different value.
            If Me._SharedSettings Is Nothing OrElse Me._SharedSettings.Equals(value) = False Then
                Me._SharedSettings = value
                Me.NotifyPropertyChanged("SharedSettings")
            End If
        End Set
    End Property
    Private _SharedSettings As SharedSettings

    Public Property LocalSyncSettings As LocalSyncSettings
        Get
            Return _LocalSyncSettings
        End Get
        Set(value As LocalSyncSettings)
            If Me._LocalSyncSettings Is Nothing OrElse Me._LocalSyncSettings.Equals(value) = False Then
                Me._LocalSyncSettings = value
                Me.NotifyPropertyChanged("LocalSyncSettings")
            End If
        End Set
    End Property
    Private _LocalSyncSettings As LocalSyncSettings

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' The hook runs after the base call, because in WPF the window handle exists only once the
        ' source is initialised.
        If TelerikMethods.Current.IsDarkTheme = True Then
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub

    ''' <summary>
    ''' If either save throws, DialogResult is never set and the dialog stays open.
    ''' </summary>
    Private Async Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Me.SharedSettings.SaveProfile()
        Await Me.LocalSyncSettings.SaveProfileAsync
        ' Setting DialogResult closes a window shown with ShowDialog and hands this value back to
        ' the caller.
        Me.DialogResult = True
    End Sub

End Class
