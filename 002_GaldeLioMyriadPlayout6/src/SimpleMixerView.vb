' Shows whether a microphone is live, either one mixer channel or the mixer's overall mic-live
' state, as a tile with on and off text, image and colours. SetXml reads the layout settings into
' the ChannelIndex property and the display view model, and GetXml writes them back. Setting
' MixerInterface rewires the WithEvents handlers and refreshes the display. Mixer events and
' refreshes all end in SetDisplay, which writes the view model on the UI thread through
' Dispatcher.Invoke.
Option Explicit On
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Extensions
Imports GaldeLio.Common6.Metrics
Imports System.ComponentModel.DataAnnotations
Imports GaldeLio.Common6.Syntax
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports Telerik.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media


''' <summary>
''' Interaction logic for SimpleMixerView.xaml
''' </summary>
Partial Public Class SimpleMixerView
    Inherits UserControl
    Implements IViewTileMixer, INotifyPropertyChanged

    Protected Friend Shadows Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Property CurrentUser As MyriadUser Implements IViewTile.CurrentUser
    Public ReadOnly Property HasRibbon As Boolean = False Implements IViewTile.HasRibbon
    Public Property IsRibbonMinimised As Boolean Implements IViewTile.IsRibbonMinimised
    Public Overridable ReadOnly Property TileTitle As String = My.Resources.PlayoutStringResources.SimpleMixerViewText Implements IViewTile.TileTitle
    Public Property SharedSettings As SharedSettings Implements IViewTile.SharedSettings
    Public ReadOnly Property MetricsWatcher As ViewWatcher = New ViewWatcher(Me) Implements IViewTile.MetricsWatcher

    Public Sub ProcessUserLoggingOut() Implements IViewTile.ProcessUserLoggingOut
        'nothing to do
    End Sub

    Public Sub StartTile() Implements IViewTile.StartTile
        'nothing to do
    End Sub

    Public Sub RestartTile() Implements IViewTile.RestartTile
        'nothing to do
    End Sub

    Public Sub StopTile(ByVal unloading As Boolean) Implements IViewTile.StopTile
        'nothing to do
    End Sub

    Private _LayoutBasePath As String

    ''' <summary>
    ''' Returns False when no settings element is given or the view model rejects its section. The
    ''' base path is stored even in that case.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean Implements IViewTile.SetXml
        _LayoutBasePath = layoutBasePath
        If x Is Nothing Then Return False
        Dim xsettings As XElement = x
        ' * channel
        Dim xchannel = xsettings.Elements("channel").FirstOrDefault()
        If xchannel Is Nothing Then
            ' A missing channel element means channel 0, which follows the mixer's overall
            ' mic-live flag rather than a single channel.
            ChannelIndex = 0
        Else
            ChannelIndex = XmlFn.ReadSettingFromXml(xchannel, "index", 0)
        End If
        ' * smartDisplaySettings
        Dim vm = ViewModel
        Dim xsmartDisplaySettings As XElement = xsettings.Elements("smartDisplaySettings").FirstOrDefault()
        ' On failure the method returns before the on and off text, images and colours are read,
        ' so those keep their previous values. ChannelIndex has already been updated by this
        ' point.
        If Not ViewModel.SetXml(xsmartDisplaySettings, layoutBasePath) Then Return False

        vm.TextValueOn = XmlFn.ReadSettingFromXml(xsettings, "textValueOn", "Mic On")
        vm.TextValueOff = XmlFn.ReadSettingFromXml(xsettings, "textValueOff", "Mic Off")
        vm.ImageLocationOn = XmlFn.ReadSettingFromXml(xsettings, "imageLocationOn", "")
        vm.ImageLocationOff = XmlFn.ReadSettingFromXml(xsettings, "imageLocationOff", "")
        Dim xbackgroundColorOn = xsettings.Elements("backgroundColorOn").FirstOrDefault()
        If xbackgroundColorOn Is Nothing Then
            ' An absent colour element clears the setting. In the off state, SetDisplay then falls
            ' back to the application's tab background colour.
            vm.BackgroundColorOn = Nothing
        Else
            Try
                vm.BackgroundColorOn = CType(System.Windows.Media.ColorConverter.ConvertFromString(xbackgroundColorOn.Value), Color?)
            Catch ex As Exception
                ' If parsing fails, the error is reported without rethrowing, and
                ' BackgroundColorOn keeps whatever value it had before.
                ___BRDebug.ReportError(My.Resources.PlayoutStringResources.ReadingBackgroundColourOnSettingFromLayoutFileIntoSimpleMixerViewText, ex, False)
            End Try
        End If
        vm.TextColorOn = XmlFn.ReadSettingFromXml(xsettings, "textColorOn", Office2019Palette.Palette.MainForegroundColor)
        Dim xbackgroundColorOff = xsettings.Elements("backgroundColorOff").FirstOrDefault()
        If xbackgroundColorOff Is Nothing Then
            vm.BackgroundColorOff = Nothing
        Else
            Try
                vm.BackgroundColorOff = CType(System.Windows.Media.ColorConverter.ConvertFromString(xbackgroundColorOff.Value), Color?)
            Catch ex As Exception
                ___BRDebug.ReportError(My.Resources.PlayoutStringResources.ReadingBackgroundColorOffSettingFromLayoutFileIntoSimpleMixerViewText, ex, False)
            End Try
        End If
        vm.TextColorOff = XmlFn.ReadSettingFromXml(xsettings, "textColorOff", Office2019Palette.Palette.MainForegroundColor)
        ' The image location is cleared before UpdateDisplay, so the image shown is chosen afresh
        ' from the on or off settings just read.
        ViewModel.ImageLocation = ""
        UpdateDisplay()
        Return True
    End Function

    Public Function GetXml() As XElement Implements IViewTile.GetXml
        ' The background colours are written only when they have a value, and an embedded Nothing
        ' adds no element. On reload, an unset colour therefore comes back as Nothing.
        Dim x = <mixerViewSettings>
                    <channel>
                        <%= XmlFn.ToXElement(_ChannelIndex, "index") %>
                    </channel>
                    <%= XmlFn.ToXElementCData(ViewModel.ImageLocationOn, "imageLocationOn") %>
                    <%= XmlFn.ToXElementCData(ViewModel.ImageLocationOff, "imageLocationOff") %>
                    <%= XmlFn.ToXElementCData(ViewModel.TextValueOn, "textValueOn") %>
                    <%= XmlFn.ToXElementCData(ViewModel.TextValueOff, "textValueOff") %>
                    <%= If(ViewModel.BackgroundColorOn.HasValue, XmlFn.ToXElement(ViewModel.BackgroundColorOn.Value, "backgroundColorOn"), Nothing) %>
                    <%= If(ViewModel.BackgroundColorOff.HasValue, XmlFn.ToXElement(ViewModel.BackgroundColorOff.Value, "backgroundColorOff"), Nothing) %>
                    <%= XmlFn.ToXElement(ViewModel.TextColorOn, "textColorOn") %>
                    <%= XmlFn.ToXElement(ViewModel.TextColorOff, "textColorOff") %>
                    <%= _ViewModel.GetXml() %>
                </mixerViewSettings>
        Return x
    End Function

    'arched so that the settings can have their own layout and sections on the ViewTileLayoutSettingsWindow
    <ViewTileLayoutSetting()>
    <[Display](Name:="MixerView Settings", Description:="")>
    Public Property ViewModel As SmartDisplayViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As SmartDisplayViewModel)
            ' PropertyChanged is raised only when the new model is not Equals to the current one,
            ' so reassigning the same instance does nothing.
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property
    Private _ViewModel As SmartDisplayViewModel

    <ViewTileLayoutSetting()>
    Public Property ChannelIndex As Integer
        Get
            Return _ChannelIndex
        End Get
        Set(ByVal value As Integer)
            ' The value is stored and change notification raised only for an actual change.
            ' Setting it does not refresh the display by itself.
            If Not _ChannelIndex.Equals(value) Then
                _ChannelIndex = value
                NotifyPropertyChanged("ChannelIndex")
            End If
        End Set
    End Property
    Private _ChannelIndex As Integer

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        'assign empty view models to avoid default layouts forcing runtime exceptions
        ViewModel = New SmartDisplayViewModel
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ___BRDebug.EnterMethod()

        Language = Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        ___BRDebug.ExitMethod()
    End Sub

    'mixer interface - send updates about the mixer, or mic, levels
    Public Property MixerInterface As MixerInterface Implements IViewTileMixer.MixerInterface
        Get
            Return _MixerInterface
        End Get
        Set(ByVal value As MixerInterface)
            ' Assigning to the WithEvents field detaches the handlers from the previous interface
            ' and attaches them to the new one. The display is then recomputed from the new
            ' interface's current state.
            If _MixerInterface Is Nothing OrElse Not _MixerInterface.Equals(value) Then
                _MixerInterface = value
                NotifyPropertyChanged("MixerInterface")
                UpdateDisplay()
            End If
        End Set
    End Property
    'MuteChannel mixer interface
    WithEvents _MixerInterface As MixerInterface
    ''' <summary>
    ''' Channel numbers in the events start at 0, while ChannelIndex starts at 1. For example,
    ''' ChannelIndex 3 reacts only to events where e.ChannelIndex is 2. Events for other channels
    ''' are ignored.
    ''' </summary>
    Private Sub _MixerInterface_ChannelFaderStateChangeEvent(sender As MixerInterface, e As MixerInterface.ChannelChangeEventArgs) Handles _MixerInterface.ChannelFaderStateChangeEvent
        If sender IsNot Nothing AndAlso e IsNot Nothing Then
            If _ChannelIndex = e.ChannelIndex + 1 Then
                SetDisplay(e.ChannelState.FaderState.HasFlag(MixerInterface.ChannelState.FaderStateFlags.MicLiveActive))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the display from the mixer's current state rather than waiting for the next
    ''' event. Without a mixer, the tile shows the "not configured" text, the crossed-microphone
    ''' image and the alternative background.
    ''' </summary>
    Private Sub UpdateDisplay()
        If _MixerInterface Is Nothing Then
            Dispatcher.Invoke(Sub()
                                  With ViewModel
                                      .TextValue = My.Resources.PlayoutStringResources.NotConfiguredWithBracketsText
                                      .Image = FindResource("MicrophoneCross512Image")
                                      .BackgroundColor = Office2019Palette.Palette.AlternativeBackgroundColor
                                  End With
                              End Sub)
        Else
            If ChannelIndex = 0 Then
                SetDisplay(_MixerInterface.MicLiveActive)
            Else
                ' ChannelIndex N reads ChannelStates(N - 1), so 1 maps to the first entry. An
                ' index outside 1 to Count, including a negative one, shows the off state.
                If IsInRange(ChannelIndex, 1, _MixerInterface.ChannelStates.Count) Then
                    SetDisplay(_MixerInterface.ChannelStates(ChannelIndex - 1).FaderState.HasFlag(MixerInterface.ChannelState.FaderStateFlags.MicLiveActive))
                Else
                    SetDisplay(False)
                End If
            End If
        End If
    End Sub

    Private Sub _MixerInterface_MicLiveActiveChangeEvent(sender As MixerInterface, e As MixerInterface.MicLiveActiveChangeEventArgs) Handles _MixerInterface.MicLiveActiveChangeEvent
        ' This applies to ChannelIndex 0 or below, the same cases that ignore per-channel events.
        ' A configured channel never reacts to the overall mic-live flag here.
        If _ChannelIndex <= 0 Then
            SetDisplay(e.MicLiveActive)
        End If
    End Sub

    ''' <summary>
    ''' Applies either the on or off set of view-model settings. Invoke runs synchronously on the
    ''' control's dispatcher thread, so this can be called from mixer event handlers.
    ''' </summary>
    Private Sub SetDisplay(ByVal value As Boolean)
        Dispatcher.Invoke(Sub()
                              With ViewModel
                                  If value Then
                                      .TextValue = .TextValueOn
                                      ' A non-empty custom image path is used through its full
                                      ' on-location form. An empty path falls back to the built-in
                                      ' microphone image resource.
                                      If .ImageLocationOn > "" Then
                                          .ImageLocation = .FullImageLocationOn
                                      Else
                                          .Image = FindResource("Microphone512Image")
                                      End If
                                      ' Unlike the off state, the on background is copied as
                                      ' stored with no fallback, so an unset on colour assigns
                                      ' Nothing.
                                      .BackgroundColor = .BackgroundColorOn
                                      .TextColor = .TextColorOn
                                  Else
                                      .TextValue = .TextValueOff
                                      If .ImageLocationOff > "" Then
                                          .ImageLocation = .FullImageLocationOff
                                      Else
                                          .Image = FindResource("MicrophoneCross512Image")
                                      End If
                                      If .BackgroundColorOff.HasValue Then 'and actually use the setting
                                          .BackgroundColor = .BackgroundColorOff
                                      Else 'use background default
                                          ' The fallback colour is looked up in the application's
                                          ' resources rather than the control's, so it follows the
                                          ' application theme.
                                          .BackgroundColor = Application.Current.FindResource("MainWindowTabBackgroundColor")
                                      End If
                                      .TextColor = .TextColorOff
                                  End If
                              End With
                          End Sub)
    End Sub

End Class
