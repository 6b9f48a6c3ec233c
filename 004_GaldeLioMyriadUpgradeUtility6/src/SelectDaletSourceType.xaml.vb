' Collects the settings for a Dalet source in a dialog window: a Microsoft SQL Server connection
' with a database name, or the parts of a SQL Anywhere connection. Each value is a bindable
' property whose setter raises PropertyChanged only when the value actually changes. The SQL
' Anywhere connection string is built from, and split back into, the host, server, database, user
' and password values. The password is kept only in the password box. OK and Cancel clicks are
' reported to a WindowWatcher, and OK closes the dialog with a True result.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Xml.Serialization

Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI

Public Class SelectDaletSourceType
    Inherits Window
    Implements INotifyPropertyChanged

#Region "Events"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter passes NameOf of its own property, so renaming a property keeps the event name
    ''' in step with it.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Built when the field is initialised, before the constructor body runs. It receives this
    ''' window and is told of every OK or Cancel click.
    ''' </summary>
    Private _WindowWatcher As New WindowWatcher(Me)

    Private _DaletSourceType As DaletSourceTypeEnum
    Public Property DaletSourceType As DaletSourceTypeEnum
        Get
            Return _DaletSourceType
        End Get
        Set
            ' Enum Equals compares by value, so assigning the current source type raises no event.
            If Not _DaletSourceType.Equals(Value) Then
                _DaletSourceType = Value
                NotifyPropertyChanged(NameOf(DaletSourceType))
            End If
        End Set
    End Property

    Private _MsSqlConnectionSettings As New SqlConnectionSettings
    Public Property MsSqlConnectionSettings As SqlConnectionSettings
        Get
            Return _MsSqlConnectionSettings
        End Get
        Set
            If Not _MsSqlConnectionSettings.Equals(Value) Then
                _MsSqlConnectionSettings = Value
                NotifyPropertyChanged(NameOf(MsSqlConnectionSettings))
            End If
        End Set
    End Property

    Private _MsSqlDatabaseName As String = "Galaxy"
    Public Property MsSqlDatabaseName As String
        Get
            Return _MsSqlDatabaseName
        End Get
        Set(value As String)
            ' The Nothing check comes first so that Equals is never called on a null field. When
            ' the field is Nothing, any assignment, even of Nothing, raises the event.
            If _MsSqlDatabaseName Is Nothing OrElse Not _MsSqlDatabaseName.Equals(value) Then
                _MsSqlDatabaseName = value
                NotifyPropertyChanged(NameOf(MsSqlDatabaseName))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing is stored for this property; it is derived from five parts. With host "h1", server
    ''' "s1", the default database, user "DBA" and password "p", the getter returns
    ''' "Host=h1;ServerName=s1;DatabaseName=Dalet51v12;UserID=DBA;Password=p;", with the password as
    ''' plain text.
    ''' </summary>
    Public Property SqlAnywhereConnectionString As String
        Get
            Return String.Format("Host={0};ServerName={1};DatabaseName={2};UserID={3};Password={4};",
                                 Me.SqlAnywhereHostName,
                                 Me.SqlAnywhereServerName,
                                 Me.SqlAnywhereDatabaseName,
                                 Me.SqlAnywhereUserId,
                                 Me.SqlAnywherePasswordBox.Password)
        End Get
        Set(value As String)
            ' A blank or whitespace string leaves every part as it was. Otherwise each part is
            ' read by its key, using the "=" and ";" delimiters. The first four parts go through
            ' their setters and raise change events, while the password goes straight into the
            ' password box without one.
            If Not String.IsNullOrWhiteSpace(value) Then
                Me.SqlAnywhereHostName = GetStringSection2(value, "Host", "=", False, ";", True)
                Me.SqlAnywhereServerName = GetStringSection2(value, "ServerName", "=", False, ";", True)
                Me.SqlAnywhereDatabaseName = GetStringSection2(value, "DatabaseName", "=", False, ";", True)
                Me.SqlAnywhereUserId = GetStringSection2(value, "UserID", "=", False, ";", True)
                Me.SqlAnywherePasswordBox.Password = GetStringSection2(value, "Password", "=", False, ";", True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Has no default, so it starts as Nothing until it is set directly or through the connection
    ''' string.
    ''' </summary>
    Private _SqlAnywhereHostName As String
    Public Property SqlAnywhereHostName As String
        Get
            Return _SqlAnywhereHostName
        End Get
        Set
            If _SqlAnywhereHostName Is Nothing OrElse Not _SqlAnywhereHostName.Equals(Value) Then
                _SqlAnywhereHostName = Value
                NotifyPropertyChanged(NameOf(SqlAnywhereHostName))
            End If
        End Set
    End Property

    Private _SqlAnywhereServerName As String
    Public Property SqlAnywhereServerName As String
        Get
            Return _SqlAnywhereServerName
        End Get
        Set(value As String)
            If _SqlAnywhereServerName Is Nothing OrElse Not _SqlAnywhereServerName.Equals(value) Then
                _SqlAnywhereServerName = value
                NotifyPropertyChanged(NameOf(SqlAnywhereServerName))
            End If
        End Set
    End Property

    Private _SqlAnywhereUserId As String = "DBA"
    Public Property SqlAnywhereUserId As String
        Get
            Return _SqlAnywhereUserId
        End Get
        Set(value As String)
            If _SqlAnywhereUserId Is Nothing OrElse Not _SqlAnywhereUserId.Equals(value) Then
                _SqlAnywhereUserId = value
                NotifyPropertyChanged(NameOf(SqlAnywhereUserId))
            End If
        End Set
    End Property

    Private _SqlAnywhereDatabaseName As String = "Dalet51v12"
    Public Property SqlAnywhereDatabaseName As String
        Get
            Return _SqlAnywhereDatabaseName
        End Get
        Set(value As String)
            If _SqlAnywhereDatabaseName Is Nothing OrElse Not _SqlAnywhereDatabaseName.Equals(value) Then
                _SqlAnywhereDatabaseName = value
                NotifyPropertyChanged(NameOf(SqlAnywhereDatabaseName))
            End If
        End Set
    End Property

#End Region

#Region "Methods"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' WPF formats bound values using the element's Language, so copying the thread culture's
        ' name makes numbers and dates follow the user's regional settings.
        Me.Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub
#End Region

#Region "Events Handlers"
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        ' Cancel does not set DialogResult here; it only reports the click.
        _WindowWatcher.UserClickedCancel()
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()

        'This is an experiment to fix the issue that only shows up when the application runs in high-DPI mode in Windows 8.1
        OkButton.IsEnabled = False
        OkButton.IsEnabled = True

        ' Setting DialogResult to True closes a window shown with ShowDialog and returns True to
        ' the caller.
        DialogResult = True
    End Sub

    Private Sub SelectMsSqlConnectionButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectMsSqlConnectionButton.Click
        ' The dialog edits a new object built from the current connection string, so cancelling it
        ' leaves the current settings untouched.
        Dim connectionSettings As New SqlConnectionSettings(MsSqlConnectionSettings.ConnectionString)

        If SqlConnectionSettingsWindow.Show(Me, connectionSettings) Then
            ' Replaced only when the dialog reports success, which raises the change event if the
            ' new settings differ.
            Me.MsSqlConnectionSettings = connectionSettings
        End If
    End Sub

    Private Async Sub TestSqlConnectionButton_Click(sender As Object, e As RoutedEventArgs) Handles TestSqlConnectionButton.Click
        ' The whole window is disabled while the test is awaited, blocking repeat clicks and edits
        ' until it finishes.
        Me.IsEnabled = False
        ' A False result shows nothing here; only a successful test produces a message.
        If Await Me.MsSqlConnectionSettings.TestDatabaseConnectionAsync(Me.MsSqlDatabaseName, 10, False) Then
            MessageBox.Show("The connection to the database on the SQL Server was tested successfully", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        Me.IsEnabled = True
    End Sub
#End Region

End Class
