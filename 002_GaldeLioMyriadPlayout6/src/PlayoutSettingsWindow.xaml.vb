' Edits one named settings profile of the playout application and writes it back when OK is
' accepted. The constructor loads a PlayoutSettings and a SharedSettings instance for the profile
' and fills blank data and SQL locations with defaults. It turns the mixer's stored JSON into a
' typed connection object for the configured mixer type, and starts reading the stations of the
' chosen database into Stations. XAML bindings edit these objects and the commands and properties
' through the PropertyChanged event. OkButton_Click checks the settings in a fixed order, turns
' the mixer object back into JSON, saves both profiles and then closes the dialog. The two test
' buttons connect over TCP, S101 and Ember+ and open a text file that lists the console's
' channels.
Option Strict Off
Imports System.CodeDom.Compiler
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.UI
Imports GaldeLio.Directory6
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.DatabaseQueries
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Connections
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayout6.DRAirLite
Imports GaldeLio.MyriadPlayout6.Mixers.DHD
Imports GaldeLio.MyriadPlayout6.Mixers.DRAuron
Imports GaldeLio.MyriadPlayout6.Mixers.Wheatstone
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.MultiStation
Imports Lawo.EmberPlusSharp.Model
Imports Lawo.EmberPlusSharp.S101
Imports Newtonsoft.Json
Imports Prism.Commands
Imports AEQMixer
Imports GaldeLio.MyriadPlayout6.Mixers
Imports GaldeLio.MyriadPlayout6.Mixers.Calrec
Imports Lawo.IO


Partial Friend Class PlayoutSettingsWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Declared Shadows so it hides any inherited member named PropertyChanged while still serving
    ''' as the interface event that WPF bindings subscribe to.
    ''' </summary>
    Public Shadows Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each setter in this window passes its own property name as a literal string. Renaming a
    ''' property without also changing that string leaves the controls bound to it showing stale
    ''' values.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub


    ''' <summary>
    ''' Returns the application's feature limits unchanged. OkButton_Click checks the counts of
    ''' selected automation and media stations against MaximumNumberQae and MaximumNumberSplits read
    ''' from here.
    ''' </summary>
    Public Overloads ReadOnly Property AllowedFeatures As Application.AllowedFeaturesClass
        Get
            Return My.Application.AllowedFeatures
        End Get
    End Property

    ''' <summary>
    ''' Declared without a type, so under Option Strict Off it is an Object. The UserClickedOk and
    ''' UserClickedCancel calls on it are resolved at run time, and it is built with this window as
    ''' its argument when the field initialisers run.
    ''' </summary>
    Private ReadOnly _WindowWatcher = New GaldeLio.Common6.Metrics.WindowWatcher(Me)

    ''' <summary>
    ''' The constructor casts the shared debug level into this enum and OkButton_Click writes it
    ''' back as a DWORD. A level between the named members, such as 3, therefore survives the round
    ''' trip unchanged.
    ''' </summary>
    Friend Enum DebugModeEnum
        Off = 0
        Normal = 5
        Maximum = 10
    End Enum

    <Flags()>
    Public Enum DisplaySettingsFlags
        Normal = 0
    End Enum

    ''' <summary>
    ''' Holds the profile loaded in the constructor. Bound controls change this instance in place,
    ''' and OkButton_Click saves it through its SaveProfile.
    ''' </summary>
    Private _PlayoutSettings As PlayoutSettings
    Public Property PlayoutSettings As PlayoutSettings
        Get
            Return _PlayoutSettings
        End Get
        Set(value As PlayoutSettings)
            ' Because of the Nothing test the first assignment always notifies. After that,
            ' assigning a value that Equals the current one raises nothing.
            If _PlayoutSettings Is Nothing OrElse Not _PlayoutSettings.Equals(value) Then
                _PlayoutSettings = value
                NotifyPropertyChanged("PlayoutSettings")
            End If
        End Set
    End Property


#Region "Properties"

    ''' <summary>
    ''' WithEvents makes VB attach the TestingSqlServerConnection handler below to whichever
    ''' instance is stored here. Assigning a new instance unhooks the old one and hooks the new one.
    ''' </summary>
    Private WithEvents _SharedSettings As GaldeLio.MyriadDatabaseCore6.SharedSettings
    Public Property SharedSettings As GaldeLio.MyriadDatabaseCore6.SharedSettings
        Get
            Return _SharedSettings
        End Get
        Private Set(value As GaldeLio.MyriadDatabaseCore6.SharedSettings)
            If _SharedSettings Is Nothing OrElse Not _SharedSettings.Equals(value) Then
                _SharedSettings = value
                NotifyPropertyChanged("SharedSettings")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handles the shared settings' connection-test event, which OkButton_Click triggers through
    ''' TestServerConnection. OK and Cancel are disabled while a test runs, so the dialog cannot be
    ''' closed or resubmitted during it.
    ''' </summary>
    Private Sub _SharedSettings_TestingSqlServerConnection(sender As SharedSettings, isTesting As Boolean) Handles _SharedSettings.TestingSqlServerConnection
        ' Going through the dispatcher puts the button changes on the UI thread, whichever thread
        ' raises the event.
        Dispatcher.InvokeAsync(
            Sub()
                OkButton.IsEnabled = Not isTesting
                CancelButton.IsEnabled = Not isTesting
            End Sub)
    End Sub

#Region "Debug"

    ''' <summary>
    ''' The constructor fills this from the static shared DebugMode. OkButton_Click saves it only
    ''' after both profiles have been written.
    ''' </summary>
    Private _DebugMode As DebugModeEnum
    Public Property DebugMode As DebugModeEnum
        Get
            Return CType(_DebugMode, DebugModeEnum)
        End Get
        Set(value As DebugModeEnum)
            If Not _DebugMode.Equals(value) Then
                _DebugMode = value
                NotifyPropertyChanged("DebugMode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Saved by OkButton_Click as the DWORD 1 for True and 0 for False.
    ''' </summary>
    Private _DebugAsynchronousWriteMode As Boolean
    Public Property DebugAsynchronousWriteMode As Boolean
        Get
            Return _DebugAsynchronousWriteMode
        End Get
        Set(value As Boolean)
            If Not _DebugAsynchronousWriteMode.Equals(value) Then
                _DebugAsynchronousWriteMode = value
                NotifyPropertyChanged("DebugAsynchronousWriteMode")
            End If
        End Set
    End Property

#End Region

#Region "MultiProfiles"
    Private _ProfileList As List(Of ProfileDescription)
    Public ReadOnly Property ProfileList As List(Of ProfileDescription)
        Get
            ' The profile list is read from disk on first access and then cached for the life of
            ' the window, so profiles added meanwhile through EditProfiles do not show up here.
            If _ProfileList Is Nothing Then
                _ProfileList = Common6.Profiles.ReadAllProfiles(ProfileDescription.LocationTypeFlags.MyriadPlayout)
            End If
            Return _ProfileList
        End Get
    End Property

    ''' <summary>
    ''' The command is created when the field initialisers run and bound from XAML. It has no
    ''' CanExecute delegate, so it is always enabled.
    ''' </summary>
    Private _EditProfilesCommand As New DelegateCommand(AddressOf EditProfiles)
    Public ReadOnly Property EditProfilesCommand As DelegateCommand
        Get
            Return _EditProfilesCommand
        End Get
    End Property

    ''' <summary>
    ''' Opens the shared profile window in editing mode with no OK or Cancel buttons and nothing
    ''' preselected. Whatever the user does there, no value flows back into this window's settings.
    ''' </summary>
    Private Sub EditProfiles()
        Dim profileParams As New GaldeLio.Common6.UI.SelectProfileParams With
        {
            .AllowEditing = True,
            .ShowOkCancelButtons = False,
            .SelectedProfileName = ""
        }

        GaldeLio.Common6.UI.SelectProfileWindow.Show(Me, GaldeLio.Common6.ProfileDescription.LocationTypeFlags.MyriadPlayout, My.Resources.DatabaseResources.EditProfilesText, profileParams)


    End Sub

#End Region


    Private _AvailableSerialPorts As ObservableCollection(Of String)
    Public ReadOnly Property AvailableSerialPorts As ObservableCollection(Of String)
        Get
            ' The serial port names are taken once, on first access. Ports attached after that are
            ' not listed until a new window is opened.
            If _AvailableSerialPorts Is Nothing Then
                _AvailableSerialPorts = New ObservableCollection(Of String)(System.IO.Ports.SerialPort.GetPortNames().ToList())
            End If
            Return _AvailableSerialPorts
        End Get
    End Property

#Region "Mixer"

    ''' <summary>
    ''' Set once in the constructor, holding one item for each MixerTypeEnum member, sorted. These
    ''' are the choices offered for the mixer type.
    ''' </summary>
    Private _ValidMixerTypes As List(Of EnumComboItem)
    Public Property ValidMixerTypes As List(Of EnumComboItem)
        Get
            Return _ValidMixerTypes
        End Get
        Set(value As List(Of EnumComboItem))
            If _ValidMixerTypes Is Nothing OrElse Not _ValidMixerTypes.Equals(value) Then
                _ValidMixerTypes = value
                NotifyPropertyChanged("ValidMixerTypes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Seeds the shared mic and playout channel lists when the user picks a mixer type. Only the
    ''' DHD, DRAuron and Calrec types use these lists; any other type leaves them untouched.
    ''' </summary>
    Private Sub MixerTypeComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles MixerTypeComboBox.SelectionChanged
        ' Reads the type from the bound settings rather than from the combo box, so it relies on
        ' the binding having already written the new selection into PlayoutSettings.Mixer.
        Select Case PlayoutSettings.Mixer.MixerType
            Case PlayoutSettings.MixerTypeEnum.DHD
                ' A collection is replaced only when HasItems says it holds nothing. Identifiers
                ' entered under one of these three types are therefore kept when switching to
                ' another of them.
                If Not HasItems(MixerMicIdentifiers) Then
                    ' The name here resolves to this window's DHDMixerConnectionSettings property,
                    ' whose getter builds a default object if none exists. The new collection is a
                    ' copy, so edits to it reach the connection object only when OkButton_Click
                    ' copies them back with ToList.
                    MixerMicIdentifiers = New ObservableCollection(Of Mixers.MixerChannelIdentifier)(DHDMixerConnectionSettings.MicChannelIdentifiers)
                End If
                If Not HasItems(MixerMyriadIdentifiers) Then
                    MixerMyriadIdentifiers = New ObservableCollection(Of Mixers.MixerChannelIdentifier)(DHDMixerConnectionSettings.MyriadChannelIdentifiers)
                End If
            Case PlayoutSettings.MixerTypeEnum.DRAuron
                If Not HasItems(MixerMicIdentifiers) Then
                    MixerMicIdentifiers = New ObservableCollection(Of Mixers.MixerChannelIdentifier)(DRAuronMixerConnectionSettings.MicChannelIdentifiers)
                End If
                If Not HasItems(MixerMyriadIdentifiers) Then
                    MixerMyriadIdentifiers = New ObservableCollection(Of Mixers.MixerChannelIdentifier)(DRAuronMixerConnectionSettings.MyriadChannelIdentifiers)
                End If
            Case PlayoutSettings.MixerTypeEnum.Calrec
                If Not HasItems(MixerMicIdentifiers) Then
                    MixerMicIdentifiers = New ObservableCollection(Of Mixers.MixerChannelIdentifier)(CalrecMixerConnectionSettings.MicChannelIdentifiers)
                End If
                If Not HasItems(MixerMyriadIdentifiers) Then
                    MixerMyriadIdentifiers = New ObservableCollection(Of Mixers.MixerChannelIdentifier)(CalrecMixerConnectionSettings.MyriadChannelIdentifiers)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' One mic identifier list is shared by the DHD, DRAuron and Calrec connection objects. The
    ''' setters of those objects and the selection handler above fill it, and OkButton_Click copies
    ''' it into whichever type is being saved.
    ''' </summary>
    Private _MixerMicIdentifiers As ObservableCollection(Of Mixers.MixerChannelIdentifier)
    Public Property MixerMicIdentifiers As ObservableCollection(Of Mixers.MixerChannelIdentifier)
        Get
            Return _MixerMicIdentifiers
        End Get
        Set(value As ObservableCollection(Of Mixers.MixerChannelIdentifier))
            If _MixerMicIdentifiers Is Nothing OrElse Not _MixerMicIdentifiers.Equals(value) Then
                _MixerMicIdentifiers = value
                NotifyPropertyChanged("MixerMicIdentifiers")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the list that pairs with MixerMicIdentifiers and follows the same fill and save
    ''' path, but it holds the identifiers taken from the MyriadChannelIdentifiers property.
    ''' </summary>
    Private _MixerMyriadIdentifiers As ObservableCollection(Of Mixers.MixerChannelIdentifier)
    Public Property MixerMyriadIdentifiers As ObservableCollection(Of Mixers.MixerChannelIdentifier)
        Get
            Return _MixerMyriadIdentifiers
        End Get
        Set(value As ObservableCollection(Of Mixers.MixerChannelIdentifier))
            If _MixerMyriadIdentifiers Is Nothing OrElse Not _MixerMyriadIdentifiers.Equals(value) Then
                _MixerMyriadIdentifiers = value
                NotifyPropertyChanged("MixerMyriadIdentifiers")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Created when the field initialisers run, so the DR panel always has an object to bind to.
    ''' The constructor replaces it only when the profile's mixer type is DR.
    ''' </summary>
    Private _DRMixerConnectionSettings As New DRAirLiteMixer.DRConnectionSettings()
    Public Property DRMixerConnectionSettings As DRAirLiteMixer.DRConnectionSettings
        Get
            Return _DRMixerConnectionSettings
        End Get
        Set(value As DRAirLiteMixer.DRConnectionSettings)
            If _DRMixerConnectionSettings Is Nothing OrElse Not _DRMixerConnectionSettings.Equals(value) Then
                _DRMixerConnectionSettings = value
                NotifyPropertyChanged("DRMixerConnectionSettings")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other mixer types, the AEQ object is loaded from and saved to
    ''' PlayoutSettings.Mixer.Settings and not to Mixer.Connection.
    ''' </summary>
    Private _AeqMixerSettings As New AEQMixer.AeqConnectionSettings()
    Public Property AeqMixerSettings As AEQMixer.AeqConnectionSettings
        Get
            Return _AeqMixerSettings
        End Get
        Set(value As AEQMixer.AeqConnectionSettings)
            If _AeqMixerSettings Is Nothing OrElse Not _AeqMixerSettings.Equals(value) Then
                _AeqMixerSettings = value
                NotifyPropertyChanged("AeqMixerSettings")
            End If
        End Set
    End Property


    Private _CalrecMixerConnectionSettings As Mixers.Calrec.CalrecConnectionSettings
    Public Property CalrecMixerConnectionSettings As Mixers.Calrec.CalrecConnectionSettings
        Get
            ' Built lazily, so bindings and OkButton_Click never see Nothing even when the
            ' profile's mixer type is not Calrec.
            If _CalrecMixerConnectionSettings Is Nothing Then
                _CalrecMixerConnectionSettings = New Mixers.Calrec.CalrecConnectionSettings
            End If
            Return _CalrecMixerConnectionSettings
        End Get
        Set(value As Mixers.Calrec.CalrecConnectionSettings)
            ' The setter also reloads both identifier collections from the new object, which is
            ' how the constructor's deserialised connection fills the channel lists. If the new
            ' object's list is Nothing, the previous collection is left in place.
            If _CalrecMixerConnectionSettings Is Nothing OrElse Not _CalrecMixerConnectionSettings.Equals(value) Then
                _CalrecMixerConnectionSettings = value
                If _CalrecMixerConnectionSettings?.MicChannelIdentifiers IsNot Nothing Then
                    MixerMicIdentifiers = New Collections.ObjectModel.ObservableCollection(Of Mixers.MixerChannelIdentifier)(_CalrecMixerConnectionSettings.MicChannelIdentifiers)
                End If
                If _CalrecMixerConnectionSettings?.MyriadChannelIdentifiers IsNot Nothing Then
                    MixerMyriadIdentifiers = New Collections.ObjectModel.ObservableCollection(Of Mixers.MixerChannelIdentifier)(_CalrecMixerConnectionSettings.MyriadChannelIdentifiers)

                End If
                NotifyPropertyChanged("CalrecMixerConnectionSettings")
            End If
        End Set
    End Property

    Private _DHDMixerConnectionSettings As Mixers.DHD.DHDConnectionSettings
    Public Property DHDMixerConnectionSettings As Mixers.DHD.DHDConnectionSettings
        Get
            ' Works like the Calrec property: the getter creates a default object lazily and the
            ' setter below refreshes the shared identifier lists.
            If _DHDMixerConnectionSettings Is Nothing Then
                _DHDMixerConnectionSettings = New Mixers.DHD.DHDConnectionSettings
            End If
            Return _DHDMixerConnectionSettings
        End Get
        Set(value As Mixers.DHD.DHDConnectionSettings)
            If _DHDMixerConnectionSettings Is Nothing OrElse Not _DHDMixerConnectionSettings.Equals(value) Then
                _DHDMixerConnectionSettings = value
                If _DHDMixerConnectionSettings?.MicChannelIdentifiers IsNot Nothing Then
                    MixerMicIdentifiers = New Collections.ObjectModel.ObservableCollection(Of Mixers.MixerChannelIdentifier)(_DHDMixerConnectionSettings.MicChannelIdentifiers)
                End If
                If _DHDMixerConnectionSettings?.MyriadChannelIdentifiers IsNot Nothing Then
                    MixerMyriadIdentifiers = New Collections.ObjectModel.ObservableCollection(Of Mixers.MixerChannelIdentifier)(_DHDMixerConnectionSettings.MyriadChannelIdentifiers)
                End If
                NotifyPropertyChanged("DHDMixerConnectionSettings")
            End If
        End Set
    End Property

    Private _DRAuronMixerConnectionSettings As Mixers.DRAuron.DRAuronConnectionSettings
    Public Property DRAuronMixerConnectionSettings As Mixers.DRAuron.DRAuronConnectionSettings
        Get
            ' Built lazily like the other mixer objects, so the DRAuron test button can read Host
            ' and Port even when the profile's mixer type is something else.
            If _DRAuronMixerConnectionSettings Is Nothing Then
                _DRAuronMixerConnectionSettings = New Mixers.DRAuron.DRAuronConnectionSettings
            End If
            Return _DRAuronMixerConnectionSettings
        End Get
        Set(value As Mixers.DRAuron.DRAuronConnectionSettings)
            If _DRAuronMixerConnectionSettings Is Nothing OrElse Not _DRAuronMixerConnectionSettings.Equals(value) Then
                _DRAuronMixerConnectionSettings = value
                If _DRAuronMixerConnectionSettings?.MicChannelIdentifiers IsNot Nothing Then
                    MixerMicIdentifiers = New Collections.ObjectModel.ObservableCollection(Of Mixers.MixerChannelIdentifier)(_DRAuronMixerConnectionSettings.MicChannelIdentifiers)
                End If
                If _DRAuronMixerConnectionSettings?.MyriadChannelIdentifiers IsNot Nothing Then
                    MixerMyriadIdentifiers = New Collections.ObjectModel.ObservableCollection(Of Mixers.MixerChannelIdentifier)(_DRAuronMixerConnectionSettings.MyriadChannelIdentifiers)
                End If
                NotifyPropertyChanged("DRAuronMixerConnectionSettings")
            End If
        End Set
    End Property

    Private _WheatstoneMixerConnectionSettings As Mixers.Wheatstone.WheatstoneConnectionSettings
    Public Property WheatstoneMixerConnectionSettings As Mixers.Wheatstone.WheatstoneConnectionSettings
        Get
            ' The default object is assigned through the property rather than the field, so it
            ' also passes through the setter, where it gets default SLIO channels and raises a
            ' change notification.
            If _WheatstoneMixerConnectionSettings Is Nothing Then
                WheatstoneMixerConnectionSettings = New Mixers.Wheatstone.WheatstoneConnectionSettings
            End If
            Return _WheatstoneMixerConnectionSettings
        End Get
        Set(value As Mixers.Wheatstone.WheatstoneConnectionSettings)
            If _WheatstoneMixerConnectionSettings Is Nothing OrElse Not _WheatstoneMixerConnectionSettings.Equals(value) Then
                _WheatstoneMixerConnectionSettings = value

                ' A connection that was saved with no SLIO mappings comes back with the default
                ' set. An empty list therefore never reaches the validation in OkButton_Click.
                If _WheatstoneMixerConnectionSettings IsNot Nothing AndAlso _WheatstoneMixerConnectionSettings?.SlioChannels.Count = 0 Then
                    _WheatstoneMixerConnectionSettings.SetSlioChannelsToDefaults()
                End If

                NotifyPropertyChanged("WheatstoneMixerConnectionSettings")
            End If
        End Set
    End Property

#End Region


#End Region


    ''' <summary>
    ''' Loads everything for the profile named by profileName. The order matters: PlayoutSettings
    ''' and SharedSettings must be set before ReadStationsAsync and the mixer switch below read
    ''' them.
    ''' </summary>
    Public Sub New(profileName As String, ByRef flags As DisplaySettingsFlags)
        ' This call is required by the designer.
        InitializeComponent()

        ' Loaded into a local instance first and then assigned, so PropertyChanged fires once with
        ' the loaded profile rather than with an empty one.
        Dim newPlayoutSettings As New PlayoutSettings(Nothing)
        newPlayoutSettings.LoadProfile(profileName, True)
        PlayoutSettings = newPlayoutSettings

        Dim newSharedSettings As New GaldeLio.MyriadDatabaseCore6.SharedSettings()
        ' The result is kept so that stations are read only when a shared settings file was
        ' actually found. The reporting flag limits load-time messages to the media engine
        ' category.
        Dim loadResults As GaldeLio.MyriadDatabaseCore6.SharedSettings.LoadSettingsResultEnum = newSharedSettings.LoadProfile(profileName, True,
                     GaldeLio.MyriadDatabaseCore6.SharedSettings.LoadProfileReportingLevelFlags.MediaEngine)

        SharedSettings = newSharedSettings

        With SharedSettings.FileLocations
            ' A blank data folder is filled with the location that FindDataLocation finds, so the
            ' OK checks start from a usable path.
            If String.IsNullOrWhiteSpace(.Data) Then
                .Data = GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared.FindDataLocation(False)
            End If
            With .SqlConnectionSettings
                ' A blank server name switches the SQL settings to guided mode with a default
                ' local instance name. UpdateConnectionString then rebuilds the connection string
                ' from those two values.
                If .ServerNameInstance = "" Then
                    .SettingsMode = GaldeLio.Common6.SqlConnectionSettings.SettingsModeEnum.Guided
                    .ServerNameInstance = "localhost\SQLExpress"
                    .UpdateConnectionString()
                End If
            End With
        End With

        ' Any load result other than SettingsFileNotFound starts a station read, including results
        ' that reported other problems.
        If Not loadResults = GaldeLio.MyriadDatabaseCore6.SharedSettings.LoadSettingsResultEnum.SettingsFileNotFound Then
            ' Started without being awaited, so the constructor returns before Stations is filled.
            ' The list and StationName update when the read completes.
            ReadStationsAsync()
        End If


        ' Every enum member is wrapped in an EnumComboItem and the list is sorted by the items
        ' themselves. The order shown therefore depends on how EnumComboItem compares.
        ValidMixerTypes = [Enum].GetValues(GetType(PlayoutSettings.MixerTypeEnum)).Cast(Of PlayoutSettings.MixerTypeEnum)().Select(Function(m) New EnumComboItem(m)).OrderBy(Function(m) m).ToList

        MultiProfilesEnabledCheckbox.IsChecked = GaldeLio.Common6.Profiles.IsMultiProfilesEnabled

        ' Turns the stored mixer JSON into the typed object for the current type, through each
        ' property's setter. Types not listed here leave every mixer object at its default.
        Select Case _PlayoutSettings.Mixer.MixerType
            Case PlayoutSettings.MixerTypeEnum.DR
                Dim connection As DRAirLiteMixer.DRConnectionSettings = Nothing
                Try
                    ' Invalid JSON is swallowed and null JSON yields Nothing. Either way the next
                    ' line substitutes a default object, so a damaged stored value opens as blank
                    ' settings.
                    connection = JsonConvert.DeserializeObject(Of DRAirLiteMixer.DRConnectionSettings)(_PlayoutSettings.Mixer.Connection)
                Catch ex As Exception
                End Try
                If connection Is Nothing Then connection = New DRAirLiteMixer.DRConnectionSettings
                DRMixerConnectionSettings = connection
            Case PlayoutSettings.MixerTypeEnum.AEQ
                Dim connection As AEQMixer.AeqConnectionSettings = Nothing
                Try
                    ' AEQ reads Mixer.Settings, the same field OkButton_Click writes for this
                    ' type.
                    connection = JsonConvert.DeserializeObject(Of AEQMixer.AeqConnectionSettings)(_PlayoutSettings.Mixer.Settings)
                Catch ex As Exception
                End Try
                If connection Is Nothing Then connection = New AEQMixer.AeqConnectionSettings
                AeqMixerSettings = connection
            Case PlayoutSettings.MixerTypeEnum.Calrec
                Dim connection As Mixers.Calrec.CalrecConnectionSettings = Nothing
                Try
                    connection = JsonConvert.DeserializeObject(Of Mixers.Calrec.CalrecConnectionSettings)(_PlayoutSettings.Mixer.Connection)
                Catch ex As Exception
                End Try
                If connection Is Nothing Then connection = New Mixers.Calrec.CalrecConnectionSettings
                ' Assigning through the property also copies the identifier lists into
                ' MixerMicIdentifiers and MixerMyriadIdentifiers.
                CalrecMixerConnectionSettings = connection

            Case PlayoutSettings.MixerTypeEnum.DHD
                Dim connection As Mixers.DHD.DHDConnectionSettings = Nothing
                Try
                    connection = JsonConvert.DeserializeObject(Of Mixers.DHD.DHDConnectionSettings)(_PlayoutSettings.Mixer.Connection)
                Catch ex As Exception
                End Try
                If connection Is Nothing Then connection = New Mixers.DHD.DHDConnectionSettings
                DHDMixerConnectionSettings = connection
            Case PlayoutSettings.MixerTypeEnum.DRAuron
                Dim connection As Mixers.DRAuron.DRAuronConnectionSettings = Nothing
                Try
                    connection = JsonConvert.DeserializeObject(Of Mixers.DRAuron.DRAuronConnectionSettings)(_PlayoutSettings.Mixer.Connection)
                Catch ex As Exception
                End Try
                If connection Is Nothing Then connection = New Mixers.DRAuron.DRAuronConnectionSettings
                DRAuronMixerConnectionSettings = connection
            Case PlayoutSettings.MixerTypeEnum.Wheatstone
                Dim connection As Mixers.Wheatstone.WheatstoneConnectionSettings = Nothing
                Try
                    connection = JsonConvert.DeserializeObject(Of Mixers.Wheatstone.WheatstoneConnectionSettings)(_PlayoutSettings.Mixer.Connection)
                Catch ex As Exception
                End Try
                If connection Is Nothing Then connection = New Mixers.Wheatstone.WheatstoneConnectionSettings
                ' Passes through the setter, so a stored connection with no SLIO channels gets the
                ' defaults here.
                WheatstoneMixerConnectionSettings = connection
        End Select


        ' Both debug values come from static members of SharedSettings and not from the instance
        ' loaded above.
        Me.DebugMode = CType(GaldeLio.MyriadDatabaseCore6.SharedSettings.DebugMode, DebugModeEnum)
        Me.DebugAsynchronousWriteMode = GaldeLio.MyriadDatabaseCore6.SharedSettings.DebugAsynchronousWriteMode

    End Sub


    ''' <summary>
    ''' The background hook runs only under the dark theme, before the base handler, so it is in
    ''' place before the window is first drawn.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        If Common6.UI.TelerikMethods.Current.IsDarkTheme Then
            ' to solve flash white on load for dark theme
            BackgroundColourManager.HookWindowForBackground(Me)
        End If
        MyBase.OnSourceInitialized(e)
    End Sub

    ''' <summary>
    ''' Sets the culture of this window's elements once the window has loaded.
    ''' </summary>
    Private Sub PlayoutSettingsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        HelperWpf.SetFrameworkElementCulture(Me)
    End Sub

    ''' <summary>
    ''' Each check shows a message and returns, leaving the dialog open with no DialogResult. Only
    ''' when every check passes and both profiles save does the window close with True.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Dim currentPlayoutSettings As PlayoutSettings = _PlayoutSettings
        ' Both sides of And are always evaluated. In this single-line If, the MessageBox and the
        ' Exit Sub after the colon both belong to the Then branch.
        If currentPlayoutSettings.MediaEngineConnection.MediaEngineType = MediaEngine.PlayerTypeEnum.MediaEngine And String.IsNullOrWhiteSpace(currentPlayoutSettings.MediaEngineConnection.RemoteEngineHostAddress) Then _
            MessageBox.Show(My.Resources.DatabaseResources.NeedToEnterAddressOfComputerRunningMediaEngineHostText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation) : Exit Sub

        ' Opening a database at startup or using multi-station mode needs a database name. For
        ' example, with AutoOpenDatabase False, MultiStationEnabled True and InitialDatabase "",
        ' the dialog stays open.
        If (currentPlayoutSettings.Startup.AutoOpenDatabase Or currentPlayoutSettings.MultiStationEnabled) And currentPlayoutSettings.Startup.InitialDatabase = "" Then
            MessageBox.Show(My.Resources.DatabaseResources.NeedToSelectDatabaseToOpenWhenMyriadStartsText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' Counts only ticked stations, split by automation and media type. This is skipped when
        ' multi-station mode is off, but the station list is still saved below.
        If currentPlayoutSettings.MultiStationEnabled Then
            Dim numQaeStations As Integer = Stations.Where(
                Function(s) s.IsSelected And s.StationInfo.StationType = StationInfo.StationTypeEnum.Automation).Count
            Dim numMediaStations As Integer = Stations.Where(
                Function(s) s.IsSelected And s.StationInfo.StationType = StationInfo.StationTypeEnum.Media).Count
            ' Zero automation stations passes only if at least one media station is ticked.
            ' Example: with MaximumNumberQae 2 and three automation stations ticked, the message
            ' is formatted with 3 and 2.
            Select Case numQaeStations
                Case 0
                    If numMediaStations = 0 Then
                        MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.InMultiStationModeMustSelectAtLeastOneStationToOpenText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    End If

                Case Is > AllowedFeatures.MaximumNumberQae
                    MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.SelectedStationCountExceedsLicenseText, numQaeStations, AllowedFeatures.MaximumNumberQae), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
            End Select

            ' The media station limit is checked separately, even after the automation count
            ' passed.
            If numMediaStations > AllowedFeatures.MaximumNumberSplits Then
                MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouHaveSelected0StationsToBeOpenedForPlaybackLicenseOnlyAllows1ToBeOpenedText, numMediaStations, AllowedFeatures.MaximumNumberSplits), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If

        End If

        ' The saved list is rebuilt from scratch on every click, so clicking OK again after a
        ' failed check does not add duplicates.
        With currentPlayoutSettings.MultiStation
            .Stations.Clear()
            If Stations.Count > 0 Then
                ' Ordered by StationId, so the saved order does not depend on the order in which
                ' the stations were read or ticked.
                For Each station As SelectedStationInfo In Stations.OrderBy(Function(s) s.StationInfo.StationId)
                    If station.IsSelected Then .Stations.Add(station.Settings)
                Next
            End If
        End With

        Dim currentSharedSettings As SharedSettings = _SharedSettings
        With currentSharedSettings.FileLocations
            With .SqlConnectionSettings
                ' The connection test raises TestingSqlServerConnection, which disables OK and
                ' Cancel while it runs. A failed test returns before any folder is checked or
                ' created.
                If Not .TestServerConnection(10, False) Then
                    MessageBox.Show(String.Format(My.Resources.DatabaseResources.MyriadCouldNotConnectToSQLServerValueText, .Description), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    Exit Sub
                End If
            End With
            ' Of the CheckDirectoryIsValid results, only the three cases below stop or prompt; any
            ' other result lets the data folder pass.
            Select Case CheckDirectoryIsValid(.Data, True, True)
                Case CheckDirectoryResultsEnum.IsEmpty
                    MessageBox.Show(My.Resources.DatabaseResources.MustSpecifyLocationForDataFilesText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                Case CheckDirectoryResultsEnum.InvalidPath
                    MessageBox.Show(My.Resources.DatabaseResources.MustStartDataLocationWithNetworkPathOrDriveLetterText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                Case CheckDirectoryResultsEnum.ValidButMissing
                    ' The prompt defaults to No. Declining, or a failed CreateDirectory, returns
                    ' with nothing saved.
                    If MessageBox.Show(String.Format(My.Resources.DatabaseResources.DataFileLocationValueDoesNotExistCreateItPromptText, .Data), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                    If Not SharedMethods.CreateDirectory(.Data, False) Then Exit Sub
            End Select
            ' The local cache is checked only when it is turned on. An enabled cache with a blank
            ' path is rejected before any path rule is applied.
            If .IsLocalCacheEnabled Then
                If String.IsNullOrWhiteSpace(.LocalCache) Then
                    MessageBox.Show(My.Resources.DatabaseResources.MustSpecifyLocationForLocalCacheDataFilesText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If
                ' The trimmed path is written back into the settings, so the value that gets saved
                ' has no surrounding spaces.
                .LocalCache = .LocalCache.Trim()

                ' The path must be longer than a bare drive root and have a colon and a backslash
                ' in positions 1 and 2. For example, "D:\Cache" passes, while "D:\" (length 3) and
                ' "\\server\share" fail.
                If .LocalCache.Length <= 3 OrElse .LocalCache.Substring(1, 2) <> ":\" Then _
                    MessageBox.Show(My.Resources.DatabaseResources.LocalCacheDataLocationMustBeSubfolderOnLocalDriveText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation) : Exit Sub

                Select Case CheckDirectoryIsValid(.LocalCache, True, True)
                    Case CheckDirectoryResultsEnum.IsEmpty
                        MessageBox.Show(My.Resources.DatabaseResources.MustSpecifyLocationForLocalCacheDataFilesText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    Case CheckDirectoryResultsEnum.InvalidPath
                        MessageBox.Show(My.Resources.DatabaseResources.LocalCacheDataLocationMustBeFolderOnALocalDriveText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    Case CheckDirectoryResultsEnum.ValidButMissing
                        If MessageBox.Show(String.Format(My.Resources.DatabaseResources.LocalCacheDataFileLocationValueDoesNotExistCreateItPromptText, .LocalCache), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then Exit Sub
                        If Not SharedMethods.CreateDirectory(.LocalCache, False) Then Exit Sub
                End Select
            End If
        End With


        With currentSharedSettings
            ' The save goes ahead only for validation results ordered above SettingsFileNotFound
            ' in the enum. Any lower result ends the method silently.
            Select Case .ValidateSettings(SharedSettings.LoadProfileReportingLevelFlags.All, False)
                Case Is > SharedSettings.LoadSettingsResultEnum.SettingsFileNotFound
                    ' The multi-profile flag is written here, before the mixer checks below. A
                    ' later Wheatstone rejection therefore leaves this flag already changed.
                    Common6.Profiles.IsMultiProfilesEnabled = MultiProfilesEnabledCheckbox.IsChecked.Value
                    With currentPlayoutSettings
                        With .Mixer
                            ' Serialises the edited mixer object back into the profile. DR,
                            ' Calrec, DHD, DRAuron and Wheatstone go to Connection, and AEQ goes
                            ' to Settings.
                            Select Case .MixerType
                                Case MyriadPlayout6.PlayoutSettings.MixerTypeEnum.DR
                                    .Connection = JsonConvert.SerializeObject(_DRMixerConnectionSettings)
                                Case MyriadPlayout6.PlayoutSettings.MixerTypeEnum.DRAirence
                                    ' For DRAirence the stored connection is cleared and fader
                                    ' start is not forced.
                                    .Connection = ""
                                    .Behaviour.ForceUseFaderStart = False
                                Case PlayoutSettings.MixerTypeEnum.AEQ
                                    .Settings = JsonConvert.SerializeObject(AeqMixerSettings)
                                Case MyriadPlayout6.PlayoutSettings.MixerTypeEnum.Calrec
                                    ' The edited grid collections are copied back into the
                                    ' connection object before it is serialised, so changes to the
                                    ' identifiers reach the saved JSON.
                                    CalrecMixerConnectionSettings.MicChannelIdentifiers = MixerMicIdentifiers.ToList
                                    CalrecMixerConnectionSettings.MyriadChannelIdentifiers = MixerMyriadIdentifiers.ToList
                                    .Connection = JsonConvert.SerializeObject(CalrecMixerConnectionSettings)
                                Case MyriadPlayout6.PlayoutSettings.MixerTypeEnum.DHD
                                    DHDMixerConnectionSettings.MicChannelIdentifiers = MixerMicIdentifiers.ToList
                                    DHDMixerConnectionSettings.MyriadChannelIdentifiers = MixerMyriadIdentifiers.ToList
                                    .Connection = JsonConvert.SerializeObject(DHDMixerConnectionSettings)
                                Case MyriadPlayout6.PlayoutSettings.MixerTypeEnum.DRAuron
                                    DRAuronMixerConnectionSettings.MicChannelIdentifiers = MixerMicIdentifiers.ToList
                                    DRAuronMixerConnectionSettings.MyriadChannelIdentifiers = MixerMyriadIdentifiers.ToList
                                    .Connection = JsonConvert.SerializeObject(DRAuronMixerConnectionSettings)
                                Case MyriadPlayout6.PlayoutSettings.MixerTypeEnum.Wheatstone
                                    If WheatstoneMixerConnectionSettings IsNot Nothing Then

                                        ' Rejects the same media player appearing in more than one
                                        ' SLIO mapping. For example, two rows with PlayerNumber 2
                                        ' form a group of two, so the query finds key 2 and the
                                        ' save stops.
                                        If WheatstoneMixerConnectionSettings.SlioChannels _
                                            .GroupBy(Function(slioChannel) slioChannel.PlayerNumber) _
                                            .Where(Function(group) group.Count > 1) _
                                            .Select(Function(group) group.Key).ToList().Any Then

                                            MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCanOnlyAddEachMediaPlayerOnceToListWheatstoneMixerChannelSlioMappingsDuplicatesColonText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                            Exit Sub
                                        End If
                                        ' Every mapping needs a player number of at least 1. Rows
                                        ' left at 0 are rejected.
                                        If WheatstoneMixerConnectionSettings.SlioChannels.Any(Function(settings) settings.PlayerNumber <= 0) Then
                                            MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouMustSetMediaPlayerNumberForEachWheatstoneMixerChannelSlioMappingsText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                            Exit Sub
                                        End If
                                        ' A zero or negative log-go number skips these checks, so
                                        ' several such numbers left at 0 never clash with each
                                        ' other.
                                        If WheatstoneMixerConnectionSettings.LogGoSlioNumber > 0 Then
                                            ' GetAllIds returns every SLIO number a mapping uses.
                                            ' The log-go number must not appear among the numbers
                                            ' of any mapping.
                                            If (WheatstoneMixerConnectionSettings.SlioChannels.Any(Function(settings) settings.GetAllIds().Contains(WheatstoneMixerConnectionSettings.LogGoSlioNumber))) Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetLogGoSlioNumberToSameNumberAsAnyMediaPlayerSlioMappingsText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If

                                            ' The log-go number must also differ from the dump,
                                            ' running and stopped numbers.
                                            If WheatstoneMixerConnectionSettings.LogGoSlioNumber = WheatstoneMixerConnectionSettings.LogDumpSlioNumber Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetLogGoSlioNumberToSameNumberAsDumpSlioNumberText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If

                                            If WheatstoneMixerConnectionSettings.LogGoSlioNumber = WheatstoneMixerConnectionSettings.LogIsRunningSlioNumber Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetLogGoSlioNumberToSameNumberAsLogRunningSlioNumberText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If

                                            If WheatstoneMixerConnectionSettings.LogGoSlioNumber = WheatstoneMixerConnectionSettings.LogIsStoppedSlioNumber Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetLogGoSlioNumberToSameNumberAsLogStoppedSlioNumberText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If
                                        End If
                                        ' The same clash rules apply to the dump number, compared
                                        ' with the mappings, the running number and the stopped
                                        ' number. Its clash with log-go was already checked above.
                                        If WheatstoneMixerConnectionSettings.LogDumpSlioNumber > 0 Then
                                            If (WheatstoneMixerConnectionSettings.SlioChannels.Any(Function(settings) settings.GetAllIds().Contains(WheatstoneMixerConnectionSettings.LogDumpSlioNumber))) Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetLogDumpSlioNumberToSameNumberAsAnyMediaPlayerSlioMappingsText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If

                                            If WheatstoneMixerConnectionSettings.LogDumpSlioNumber = WheatstoneMixerConnectionSettings.LogIsRunningSlioNumber Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetLogDumpSlioNumberToSameNumberAsLogRunningSlioNumberText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If


                                            If WheatstoneMixerConnectionSettings.LogDumpSlioNumber = WheatstoneMixerConnectionSettings.LogIsStoppedSlioNumber Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetLogDumpSlioNumberToSameNumberAsLogStoppedSlioNumberText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If
                                        End If
                                        ' The request-on-air number is compared with the mappings,
                                        ' the dump, running and stopped numbers and the on-air
                                        ' controller number.
                                        If WheatstoneMixerConnectionSettings.RequestOnAirControlSlioNumber > 0 Then
                                            If (WheatstoneMixerConnectionSettings.SlioChannels.Any(Function(settings) settings.GetAllIds().Contains(WheatstoneMixerConnectionSettings.RequestOnAirControlSlioNumber))) Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetRequestOnAirControlSlioNumberToSameNumberAsAnyMediaPlayerSlioMappingsText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If

                                            If WheatstoneMixerConnectionSettings.RequestOnAirControlSlioNumber = WheatstoneMixerConnectionSettings.LogDumpSlioNumber Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetRequestOnAirControlSlioNumberToSameNumberAsDumpSlioNumberText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If

                                            If WheatstoneMixerConnectionSettings.RequestOnAirControlSlioNumber = WheatstoneMixerConnectionSettings.LogIsRunningSlioNumber Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetRequestOnAirControlSlioNumberToSameNumberAsLogRunningSlioNumberText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If


                                            If WheatstoneMixerConnectionSettings.RequestOnAirControlSlioNumber = WheatstoneMixerConnectionSettings.LogIsStoppedSlioNumber Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetRequestOnAirControlSlioNumberToSameNumberAsLogStoppedSlioNumberText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If
                                            If WheatstoneMixerConnectionSettings.RequestOnAirControlSlioNumber = WheatstoneMixerConnectionSettings.IsOnAirControllerSlioNumber Then
                                                MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouCannotSetRequestOnAirControlSlioNumberToSameNumberAsOnAirControllerSlioNumberText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                                Exit Sub
                                            End If
                                        End If

                                    End If
                                    ' Reached only when every check above passed, since each
                                    ' failure returns first.
                                    .Connection = JsonConvert.SerializeObject(WheatstoneMixerConnectionSettings)
                                Case Else
                                    ' Types not listed above keep their stored connection text,
                                    ' and fader start is not forced.
                                    .Behaviour.ForceUseFaderStart = False


                            End Select
                        End With

                        ' The playout profile is saved first and the shared profile second. If the
                        ' shared save fails, the playout profile is already written and the dialog
                        ' stays open.
                        If .SaveProfile Then
                            With currentSharedSettings
                                If .SaveProfile Then
                                    ' The debug values go to the local machine registry only after
                                    ' both saves succeed.
                                    BRRegistry.WriteDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio", "DebugMode", DebugMode, 0)
                                    BRRegistry.WriteDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio", "DebugAsynchronousWriteMode", If(DebugAsynchronousWriteMode, 1, 0), -1000)
                                    _WindowWatcher.UserClickedOk()
                                    ' Setting DialogResult on a window opened with ShowDialog
                                    ' closes it and returns True to the caller.
                                    DialogResult = True
                                End If
                            End With
                        End If
                    End With
            End Select
        End With

    End Sub

    ''' <summary>
    ''' Only tells the watcher that Cancel was clicked. No settings are saved, and the in-memory
    ''' edits are dropped with the window.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub

#Region "Database and Stations"

    Private ReadOnly _SelectDatabaseCommand As New DelegateCommand(AddressOf SelectDatabaseAsync)
    Public ReadOnly Property SelectDatabaseCommand As DelegateCommand
        Get
            Return _SelectDatabaseCommand
        End Get
    End Property


    ''' <summary>
    ''' Lets the user pick the startup database on the current SQL connection, then re-reads the
    ''' station list for it.
    ''' </summary>
    Private Async Sub SelectDatabaseAsync()
        Dim databaseParams As New GaldeLio.Common6.UI.SelectDatabaseParams With
        {
            .SelectedDatabase = _PlayoutSettings.Startup.InitialDatabase,
            .AllowEditing = True
        }
        ' The database window returns "" when nothing was chosen, and the method then returns with
        ' the settings unchanged.
        Dim newDatabaseName As String = GaldeLio.Common6.UI.SelectDatabaseWindow.Show(Me, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, GaldeLio.Common6.DatabaseDescription.DatabaseTypeEnum.Myriad, "Select database", databaseParams)

        If newDatabaseName = "" Then Exit Sub

        ' The new name is stored before the database is opened, so it is kept even if the open
        ' below fails.
        _PlayoutSettings.Startup.InitialDatabase = newDatabaseName

        ' open the database and read in the stations
        Using cursor As New WaitCursor()
            ' The database is opened once and closed again under a wait cursor. Only the success
            ' of the open decides whether CloseDatabase is called, and stations are re-read either
            ' way.
            With New GaldeLio.MyriadDatabaseCore6.MyriadDatabase(Nothing, _SharedSettings.FileLocations, Nothing)
                If Await .OpenDatabaseAsync(_PlayoutSettings.Startup.InitialDatabase, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, False)) Then
                    .CloseDatabase()
                End If
            End With

        End Using
        ReadStationsAsync()
    End Sub

    Private ReadOnly _SelectStationCommand As New DelegateCommand(AddressOf SelectStationAsync)
    Public ReadOnly Property SelectStationCommand As DelegateCommand
        Get
            Return _SelectStationCommand
        End Get
    End Property

    ''' <summary>
    ''' Opens the startup database and shows the station picker, limited to automation stations,
    ''' with the current startup station preselected.
    ''' </summary>
    Private Async Sub SelectStationAsync()
        Dim stationid As Integer = _PlayoutSettings.Startup.InitialStationId
        ' In VB, comparing with > "" is True only for a non-empty string, and Nothing counts as
        ' "". Both the connection string and the database name must therefore be set.
        If _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString > "" And _PlayoutSettings.Startup.InitialDatabase > "" Then
            Using cursor As New WaitCursor()
                Dim myriaddb As New GaldeLio.MyriadDatabaseCore6.MyriadDatabase(Nothing, _SharedSettings.FileLocations, Nothing)
                If Await myriaddb.OpenDatabaseAsync(_PlayoutSettings.Startup.InitialDatabase, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(True, False)) Then
                    Dim stationParams As New GaldeLio.MyriadDatabaseCore6.UI.SelectStationWindow.SelectStationParams With
                    {
                        .SelectedStationId = stationid,
                        .ShowOnAirInformation = (Me._PlayoutSettings.OnAirControl.ControlMode = GaldeLio.MyriadDatabaseCore6.OnAirControl.ControlModeEnum.AutoCalrec)
                    }
                    ' The cursor override is turned off while the modal picker is open and
                    ' restored after it closes.
                    cursor.DisableCursorOverride = True
                    stationid = GaldeLio.MyriadDatabaseCore6.UI.SelectStationWindow.Show(Me, myriaddb, GaldeLio.MyriadDatabaseCore6.StationInfo.StationTypeEnum.Automation, stationParams)
                    ' A negative result leaves the stored startup station unchanged. Any other
                    ' result is stored and the displayed name is refreshed.
                    If stationid >= 0 Then
                        _PlayoutSettings.Startup.InitialStationId = stationid
                        UpdateStationName()
                    End If
                    cursor.DisableCursorOverride = False
                    myriaddb.CloseDatabase()
                End If
            End Using
        Else
            MessageBox.Show(My.Resources.DatabaseResources.MustEnterDatabaseConfigurationAndSelectDatabaseToOpenText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Fills Stations from the startup database, marking as selected the stations that already have
    ''' saved multi-station settings, and refreshes StationName.
    ''' </summary>
    Private Async Sub ReadStationsAsync()
        ' Cleared first, so a failed or skipped read leaves an empty list rather than stations
        ' from a previous database.
        Stations.Clear()
        If _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString > "" And _PlayoutSettings.Startup.InitialDatabase > "" Then
            With New GaldeLio.MyriadDatabaseCore6.MyriadDatabase(Nothing, _SharedSettings.FileLocations, Nothing)
                If Await .OpenDatabaseAsync(_PlayoutSettings.Startup.InitialDatabase, _SharedSettings.FileLocations.SqlConnectionSettings.ConnectionString, New OpenDatabaseParams(False, False)) Then
                    Dim stationList As List(Of StationInfo) = Await .ReadStationInfosAsync(Nothing, True, False)
                    If stationList IsNot Nothing Then
                        For Each info As StationInfo In stationList
                            Dim selectedStation As New SelectedStationInfo With {.StationInfo = info}
                            selectedStation.Settings.StationId = info.StationId
                            ' An existing saved entry is reused as the same object and ticked, so
                            ' edits in the grid change the settings that OkButton_Click saves.
                            Dim existingSettings As MultiStationSettings = PlayoutSettings.MultiStation.Stations.Where(Function(s) s.StationId = info.StationId).FirstOrDefault()
                            If existingSettings IsNot Nothing Then
                                selectedStation.Settings = existingSettings
                                selectedStation.IsSelected = True
                            ElseIf info.StationId = 0 Then
                                selectedStation.Settings.MediaEngineMode = MediaEngineModeEnum.Local
                            Else
                                selectedStation.Settings.MediaEngineMode = MediaEngineModeEnum.Remote
                            End If
                            Stations.Add(selectedStation)
                        Next
                    End If
                    ' Also reached when ReadStationInfosAsync returns Nothing. UpdateStationName
                    ' then shows the unknown text because Stations is empty.
                    .CloseDatabase()
                    UpdateStationName()
                    Exit Sub
                End If
            End With
        End If
        ' Reached when the connection string or database name is blank, or when the open fails.
        ' The name then reads as empty rather than unknown.
        Stations.Clear()
        StationName = ""
    End Sub

    Private ReadOnly _Stations As New ObservableCollection(Of SelectedStationInfo)
    Public ReadOnly Property Stations As ObservableCollection(Of SelectedStationInfo)
        Get
            Return _Stations
        End Get
    End Property

    ''' <summary>
    ''' Works out the display name of the startup station from the loaded Stations. There are three
    ''' cases: no stations, an id that is not in the list, and a match.
    ''' </summary>
    Private Sub UpdateStationName()
        If Stations Is Nothing OrElse Stations.Count = 0 Then
            StationName = My.Resources.GeneralResources.UnknownParenthesesText
        Else
            Dim stationid As Integer = _PlayoutSettings.Startup.InitialStationId
            Dim station As SelectedStationInfo = Stations.Where(Function(s) s.StationInfo.StationId = stationid).FirstOrDefault()
            If station Is Nothing Then
                ' Example: with InitialStationId 7 and no station 7 in the list, the not-found
                ' text is formatted with 7.
                StationName = String.Format(My.Resources.DatabaseResources.IDNotFoundParenthesesText, stationid)
            Else
                StationName = station.Caption
            End If


        End If
    End Sub

    Private _StationName As String
    Public Property StationName As String
        Get
            Return _StationName
        End Get
        Set(value As String)
            ' A Nothing current value always takes the new value. String.Equals compares the text
            ' with ordinal rules.
            If _StationName Is Nothing OrElse Not _StationName.Equals(value) Then
                _StationName = value
                NotifyPropertyChanged("StationName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The command parameter is the grid row being edited. CanExecute always returns True, so the
    ''' command is never disabled.
    ''' </summary>
    Private ReadOnly _EditStationMediaEngineSettingsCommand As DelegateCommand(Of SelectedStationInfo) = New DelegateCommand(Of SelectedStationInfo)(AddressOf ExecuteEditStationMediaEngineSettings, AddressOf CanExecuteEditStationMediaEngineSettings)
    Public ReadOnly Property EditStationMediaEngineSettingsCommand As DelegateCommand(Of SelectedStationInfo)
        Get
            Return _EditStationMediaEngineSettingsCommand
        End Get
    End Property
    Private Function CanExecuteEditStationMediaEngineSettings(item As SelectedStationInfo) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Opens the media engine settings for one station as a modal child window and, when it is
    ''' accepted, logs the change and asks for a restart.
    ''' </summary>
    Private Sub ExecuteEditStationMediaEngineSettings(item As SelectedStationInfo)
        If item IsNot Nothing Then
            ' Media stations get exactly 6 players. Automation stations may have between 4 and 12.
            Dim minNumberPlayers As Integer = If(item.StationInfo.StationType = StationInfo.StationTypeEnum.Media, 6, 4)
            Dim maxNumberPlayers As Integer = If(item.StationInfo.StationType = StationInfo.StationTypeEnum.Media, 6, 12)
            Dim mediaEngineParams As MediaEngineSettingsWindow.SettingsWindowParams = New MediaEngineSettingsWindow.SettingsWindowParams With {
                .MinimumNumberPlayers = minNumberPlayers,
                .MaximumNumberPlayers = maxNumberPlayers,
                .ShowSSDebugSettings = False
                }
            ' The per-station suffix and the profile name choose which media engine settings file
            ' the child window loads and saves.
            Dim stationSuffix As String = My.Application.GetPerStationFilenameSuffix(item.StationInfo)
            ' Media stations load settings of the History app type. All other stations use the
            ' MediaPlayer type.
            Dim mediaEngineLoadType As MediaEngineSettings.LoadProfileAppTypeEnum = If(item.StationInfo.StationType = StationInfo.StationTypeEnum.Media, MediaEngineSettings.LoadProfileAppTypeEnum.History, MediaEngineSettings.LoadProfileAppTypeEnum.MediaPlayer)

            Dim settingsWindow As Window = New MediaEngineSettingsWindow(
                mediaEngineLoadType,
                 mediaEngineParams,
                 SharedSettings.ProfileName,
                 stationSuffix
                )
            settingsWindow.Title = settingsWindow.Title & " - " & item.StationInfo.ToString
            settingsWindow.Owner = Me
            ' ShowDialog blocks until the child window closes. Setting Owner first keeps it
            ' centred on and above this window.
            Dim result As Boolean? = settingsWindow.ShowDialog

            ' A Nothing result, from closing without DialogResult, counts as False in VB, so
            ' nothing is logged and no restart message is shown.
            If result Then
                ' The settings-changed event is sent only when a directory database is configured.
                ' The restart message appears either way.
                If My.Application.DirectoryDatabase IsNot Nothing Then
                    My.Application.AddEventToDirectoryAsync(New Directory6.EventItem(Directory6.EventItem.SystemConstants.SettingsChanged_SS,
EventItem.IdFields.SettingsType.MediaEngine, item.StationInfo.ToString, "", Directory6.DirectoryEventStatusEnum.Maintained))
                End If
                MessageBox.Show(My.Resources.GeneralResources.YouMayNeedToRestartThisApplicationText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If

    End Sub


#End Region

    Private ReadOnly _OpenFirewallInfoCommand As New DelegateCommand(AddressOf OpenFirewallInfo)
    Public ReadOnly Property OpenFirewallInfoCommand As DelegateCommand
        Get
            Return _OpenFirewallInfoCommand
        End Get
    End Property

    ''' <summary>
    ''' Shows the firewall information for the HTTP service port as currently entered, even if it
    ''' has not been saved yet.
    ''' </summary>
    Private Sub OpenFirewallInfo()
        Firewall.DisplayHttpServiceInformation(_PlayoutSettings.Connections.ServiceHostHttpPort)
    End Sub

    Private ReadOnly _OpenUrlCommand As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OpenUrl, AddressOf CanOpenUrl)
    Public ReadOnly Property OpenUrlCommand As DelegateCommand(Of Object)
        Get
            Return _OpenUrlCommand
        End Get
    End Property

    ''' <summary>
    ''' Under Option Strict Off the Object argument is late-bound to Process.Start. Any failure to
    ''' open it is swallowed with no message.
    ''' </summary>
    Private Sub OpenUrl(url As Object)
        Try
            Process.Start(url)
        Catch ex As Exception
        End Try
    End Sub

    Private ReadOnly _CreateFirewallExceptionsCommand As New DelegateCommand(AddressOf CreateFirewallExceptions)
    Public ReadOnly Property CreateFirewallExceptionsCommand As DelegateCommand
        Get
            Return _CreateFirewallExceptionsCommand
        End Get
    End Property

    ''' <summary>
    ''' Asks for confirmation (default No), then creates firewall exceptions for the configured HTTP
    ''' port together with port 9181.
    ''' </summary>
    Private Sub CreateFirewallExceptions()
        If MessageBox.Show(My.Resources.DatabaseResources.CreateFirewallExceptionsForWindowsPromptText, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) _
            = MessageBoxResult.No Then Exit Sub

        Dim port As Integer = PlayoutSettings.Connections.ServiceHostHttpPort
        Dim serviceUrl As String = $"http://+:{port.ToString()}/"
        Dim portList As New List(Of Integer) From {port, 9181}


        ' The restart message is shown only when SetupFirewallOptions reports success.
        If Firewall.SetupFirewallOptions(serviceUrl, portList, False) Then
            MessageBox.Show(My.Resources.DatabaseResources.NeedToRestartMyriadPlayoutForFirewallChangesText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        End If
    End Sub

    Private ReadOnly _OpenHttpServiceExampleUrlCommand As DelegateCommand(Of Object) = New DelegateCommand(Of Object)(AddressOf OpenHttpServiceExampleUrl, AddressOf CanOpenUrl)
    Public ReadOnly Property OpenHttpServiceExampleUrlCommand As DelegateCommand(Of Object)
        Get
            Return _OpenHttpServiceExampleUrlCommand
        End Get
    End Property

    ''' <summary>
    ''' Shared by both URL commands; always returns True, so neither command is ever disabled.
    ''' </summary>
    Private Function CanOpenUrl(url As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The reminder that a restart may be needed comes first, because the service may still be
    ''' running with the old port or keys.
    ''' </summary>
    Private Sub OpenHttpServiceExampleUrl(url As Object)
        MessageBox.Show(My.Resources.DatabaseResources.IfJustChangedSettingNeedToRestartMyriadText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        Try
            Process.Start(url)
        Catch ex As Exception
        End Try
    End Sub

#Region "Random string (API Key)"
    ' Generate Random String data
    Private ReadOnly _RandomStringRandom As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()

    ''' <summary>
    ''' Builds the key by repeating the 62-character alphabet once per output character and picking
    ''' one character from each copy. A length of 20 gives 20 characters, and a length of 0 gives
    ''' "".
    ''' </summary>
    Public Function GetRandomString(length As Int32) As String
        Return New String(Enumerable.Repeat("ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789", length).Select(Function(s) s(GetRandomIndex(s.Length))).ToArray())
    End Function

    ''' <summary>
    ''' Returns a value from 0 to maxValue - 1 using the cryptographic generator. maxValue must be
    ''' positive, since 0 or a negative value cannot be converted to a UInteger divisor.
    ''' </summary>
    Private Function GetRandomIndex(maxValue As Integer) As Integer
        Dim buffer(3) As Byte
        ' Values at or above limit are rejected so that each remainder is equally likely. For
        ' maxValue 62, UInteger.MaxValue Mod 62 is 3, so limit is 4294967292, exactly 69273666
        ' times 62, and only the top 4 values are drawn again.
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod CUInt(maxValue))
        Dim value As UInteger
        Do
            _RandomStringRandom.GetBytes(buffer)
            value = BitConverter.ToUInt32(buffer, 0)
        Loop While value >= limit
        Return CInt(value Mod CUInt(maxValue))
    End Function

    ''' <summary>
    ''' Replaces the read-only API key with a new 20-character random key. The key is stored only
    ''' when OK saves the profile.
    ''' </summary>
    Private Sub GenerateReadAPIKeyButton_Click(sender As Object, e As RoutedEventArgs) Handles GenerateReadAPIKeyButton.Click
        PlayoutSettings.Connections.OpenApiReadKey = GetRandomString(20)
    End Sub

    ''' <summary>
    ''' Works like the read key above, for the read-write key.
    ''' </summary>
    Private Sub GenerateReadWriteAPIKeyButton_Click(sender As Object, e As RoutedEventArgs) Handles GenerateReadWriteAPIKeyButton.Click
        PlayoutSettings.Connections.OpenApiWriteKey = GetRandomString(20)
    End Sub

#End Region

    ''' <summary>
    ''' Connects to the DHD console at the entered host and port, reads its channel list over Ember+
    ''' and opens it as a text file. This is how the identifiers for the channel grids can be looked
    ''' up.
    ''' </summary>
    Private Async Sub TestDhdConnectionButton_Click(sender As Object, e As RoutedEventArgs) Handles TestDhdConnectionButton.Click
        Using cursor As New WaitCursor()
            Try
                ' OK and Cancel are disabled with the test button for the whole test. The Finally
                ' block turns them back on on every path, including the Exit Sub after a timeout.
                TestDhdConnectionButton.IsEnabled = False
                OkButton.IsEnabled = False
                CancelButton.IsEnabled = False
                ' Connect to the Console as a 2 stage process - create the S101 connection window to the Console and then Ember+ communications over the open connection

                ' Create an S101 connection as a TCP socket
                Using client As New TcpClient()
                ' Waits up to 10000 milliseconds for the TCP connection. A timeout shows a
                ' message, while a refused or failed connection throws an AggregateException from
                ' Wait.
                If Not client.ConnectAsync(DHDMixerConnectionSettings.Host, DHDMixerConnectionSettings.Port).Wait(10000) Then
                    MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MyriadCouldNotConnectToConsoleOnThatAddressText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                ' Retrieve the network stream, used to send and receive data
                ' plus wrap the stream asynchronous functions into compatible functions for S101 client
                Dim stream As Stream = client.GetStream()
                ' We have an open S101 connection and can communicate through Ember+ to the Console
                Using s101 As New S101Client(client, AddressOf stream.ReadAsync, AddressOf stream.WriteAsync)

                    ' Create an Ember+ Consumer that manages the communication session with the Console and read the root Node and all child nodes 
                    Using emberConsumer As Consumer(Of DHDDeviceRoot) = Await Consumer(Of DHDDeviceRoot).CreateAsync(s101)

                        ' Retrieve a List of channels from the Console
                        Dim channels As List(Of DHD.Channel) = emberConsumer?.Root?.Device?.Channels?.Children.ToList
                        Dim sb As New StringBuilder
                        sb.AppendLine("DHD Console information")
                        sb.AppendLine(New String("-"c, 50))
                        If HasItems(channels) Then
                            sb.AppendLine($"Found {channels.Count} channels:")
                            sb.AppendLine("    (Channel Identifier) : (Description)")
                            For Each item As DHD.Channel In channels
                                sb.AppendLine($"        '{item.Identifier}'      : '{item.Description}'")
                            Next

                            ' The report goes to a new temporary .txt file, and Process.Start
                            ' opens it with whatever program the shell links to that extension.
                            Dim filename As String = GetTempFilename("txt")
                            File.WriteAllText(filename, sb.ToString)
                            Process.Start(filename)
                        End If
                    End Using

                End Using
                End Using
            Catch ex As AggregateException
                ' Wait wraps connection errors in an AggregateException, so the inner exception is
                ' reported to give the real cause.
                ReportError(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectingToConsoleToReadChannelsListText, ex.InnerException, False, False)
            Catch ex As Exception
                ReportError(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectingToConsoleToReadChannelsListText, ex, False, False)

            Finally
                TestDhdConnectionButton.IsEnabled = True
                OkButton.IsEnabled = True
                CancelButton.IsEnabled = True
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Follows the same connect, read and report steps as the DHD test, but uses the DRAuron host
    ''' and port, reads channels under the Auron node and takes each description from the channel's
    ''' Label value.
    ''' </summary>
    Private Async Sub TestDRAuronConnectionButton_Click(sender As Object, e As RoutedEventArgs) Handles TestDRAuronConnectionButton.Click
        Using cursor As New WaitCursor()

            Try
                TestDRAuronConnectionButton.IsEnabled = False
                OkButton.IsEnabled = False
                CancelButton.IsEnabled = False
                ' Connect to the Console as a 2 stage process - create the S101 connection window to the Console and then Ember+ communications over the open connection

                ' Create an S101 connection as a TCP socket
                Using client As New TcpClient()
                ' The same 10000-millisecond limit applies. A timeout shows the DRAuron-specific
                ' message, and Finally still re-enables the buttons.
                If Not client.ConnectAsync(DRAuronMixerConnectionSettings.Host, DRAuronMixerConnectionSettings.Port).Wait(10000) Then
                    MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.MyriadCouldNotConnectToDRAuronUnitOnThatAddressText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                ' Retrieve the network stream, used to send and receive data
                ' plus wrap the stream asynchronous functions into compatible functions for S101 client
                Dim stream As Stream = client.GetStream()
                ' We have an open S101 connection and can communicate through Ember+ to the Console
                Using s101 As New S101Client(client, AddressOf stream.ReadAsync, AddressOf stream.WriteAsync)

                    ' Create an Ember+ Consumer that manages the communication session with the Console and read the root Node and all child nodes 
                    Using emberConsumer As Consumer(Of DRAuronDeviceRoot) = Await Consumer(Of DRAuronDeviceRoot).CreateAsync(s101)

                        ' Retrieve a List of channels from the Console
                        Dim channels As List(Of DRAuron.Channel) = emberConsumer?.Root?.Auron?.Channels?.Children.ToList
                        Dim sb As New StringBuilder

                        sb.AppendLine("D&R Auron Console information")
                        sb.AppendLine(New String("-"c, 50))
                        If HasItems(channels) Then
                            sb.AppendLine($"Found {channels.Count} channels:")
                            sb.AppendLine("    (Channel Identifier) : (Description)")
                            For Each item As DRAuron.Channel In channels
                                ' A channel with no Label writes an empty description rather than
                                ' failing.
                                sb.AppendLine($"        '{item.Identifier}'      : '{item.Label?.Value}'")
                            Next
                            Dim filename As String = GetTempFilename("txt")
                            File.WriteAllText(filename, sb.ToString)

                            Process.Start(filename)
                        End If
                    End Using

                End Using
                End Using
            Catch ex As AggregateException
                ' Unwrapped in the same way as in the DHD test, so the message names the
                ' underlying connection error.
                ReportError(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectingToDrauronConsoleToReadChannelsListText, ex.InnerException, False, False)
            Catch ex As Exception
                ReportError(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ConnectingToDrauronConsoleToReadChannelsListText, ex, False, False)

            Finally
                TestDRAuronConnectionButton.IsEnabled = True
                OkButton.IsEnabled = True
                CancelButton.IsEnabled = True
            End Try
        End Using

    End Sub


End Class
