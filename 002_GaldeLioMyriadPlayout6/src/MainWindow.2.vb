' Handles several main-window commands: editing the playout settings, opening the media import and
' metadata-update wizards, and showing the manage media info window. The settings handler shows a
' modal dialog and acts only when the dialog is accepted. It then copies the chosen values into
' the application's live settings, sends the debug configuration to a series of shared library
' classes, and reapplies on-air control and command processor connections to running components.
' The two wizard methods log a tracking event, build a MediaImporter for the first active station,
' initialise it asynchronously, then show a modeless wizard. The media info method brings an
' already open window forward, or else creates and loads a new one.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Threading

Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls.RibbonView
Imports GongSolutions.Wpf.DragDrop

Imports Microsoft.AspNet.SignalR.Client
Imports Prism.Commands

Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.MediaImportWizard
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.UI
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI

Partial Friend Class MainWindow
  Inherits Window
  Implements INotifyPropertyChanged, _
             IDropTarget, _
             IMainWindow

#Region "Private methods"

  ''' <summary>
  ''' Runs as an Async Sub from a command, so whoever invokes it does not wait for the final
  ''' update-handler setup to finish.
  ''' </summary>
  Private Async Sub ExecuteEditPlayoutSettings()
    'Bring up the settings page
    Dim existingProfileName = My.Application.PlayoutSettings.ProfileName
    Dim displayFlags = PlayoutSettingsWindow.DisplaySettingsFlags.Normal
    Dim wnd As New PlayoutSettingsWindow(existingProfileName, displayFlags) With {.Owner = Me}
    ' ShowDialog returns a nullable Boolean, so comparing with True is only true when the dialog
    ' was accepted; a False or Nothing result skips every update below.
    Dim settingsResult = wnd.ShowDialog()
    If settingsResult = True Then
      'Update the debug modes
      If My.Application.DirectoryDatabase IsNot Nothing Then
        ' The event is recorded only when a directory database exists, so the settings change is
        ' still applied without one.
        My.Application.AddEventToDirectoryAsync(New Directory6.EventItem(2001, 1, "", Directory6.DirectoryEventStatusEnum.Succeeded))
      End If
      ' The flags are written to ___BRDebug and its SharedConfig first, because each SetDebugMode
      ' call below receives that same SharedConfig and would otherwise get the old values.
      ___BRDebug.DebugMode = wnd.DebugMode
      ___BRDebug.SharedConfig.ForceDebugMode = wnd.DebugMode
      ___BRDebug.SharedConfig.AsynchronousWriteMode = wnd.DebugAsynchronousWriteMode
      ___BRDebug.Append("Updating library debug modes", DebugMode.Verbose, DebugIndent.None)
      GaldeLio.Common6.CommonShared.SetDebugMode(___BRDebug.SharedConfig)
      GaldeLio.Common6.UI.CommonUIShared.SetDebugMode(___BRDebug.SharedConfig)
      GaldeLio.Directory6.UI.DirectoryUIShared.SetDebugMode(___BRDebug.SharedConfig)
      GaldeLio.MyriadMediaEngineCore6.UI.MediaEngCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)
      GaldeLio.MyriadDatabaseCore6.UI.DbCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)
      GaldeLio.MyriadPlayoutCore6.UI.PlayoutCoreUIShared.SetDebugMode(___BRDebug.SharedConfig)
      GaldeLio.AudioMonitorCore6.AudioMonitorShared.SetDebugMode(___BRDebug.SharedConfig)
      GaldeLio.Publishing6.PublisherCoreShared.SetDebugMode(___BRDebug.SharedConfig)

      ' The notice is shown before the values are copied, since some changes only take effect
      ' after a restart.
      MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YouMayNeedToRestartMyriadForAnyChangesToTakeEffectText,
                      ___BRGeneral.GetApplicationTitle(),
                      MessageBoxButton.OK,
                      MessageBoxImage.Information)

      'Update the settings
      If My.Application IsNot Nothing Then
        ' Settings are copied field by field from the dialog's PlayoutSettings rather than
        ' replacing the whole object, so only the fields listed here change.
        Dim newSettings = My.Application.PlayoutSettings
        newSettings.Keyboard.UseLegacyPlayerShortcuts = wnd.PlayoutSettings.Keyboard.UseLegacyPlayerShortcuts

        Dim smartInfo = newSettings.SmartInfo
        Dim tempSmartInfo = wnd.PlayoutSettings.SmartInfo
        smartInfo.DownloadItemInformation = tempSmartInfo.DownloadItemInformation
        smartInfo.AlwaysLoadInformation = tempSmartInfo.AlwaysLoadInformation
        If My.Application.SmartInfoEngines Is Nothing = False Then
          My.Application.SmartInfoEngines.Engines.Values.ToList.ForEach(
            Sub(x As GaldeLio.MyriadDatabaseCore6.SmartInfo.SmartInfoEngine)
            End Sub)
        End If

        newSettings.Qae.ForceQaeMode = wnd.PlayoutSettings.Qae.ForceQaeMode

        Dim onAirSettings = newSettings.OnAirControl
        onAirSettings.ControlMode = wnd.PlayoutSettings.OnAirControl.ControlMode
        onAirSettings.LockLevel = wnd.PlayoutSettings.OnAirControl.LockLevel
        onAirSettings.TakeAtLogStart = wnd.PlayoutSettings.OnAirControl.TakeAtLogStart

        'Update the broadcast player accordingly
        For Each qaeInfo In My.Application.ActiveStations.Values
          ' The null-conditional check skips any station whose entry or Qae is Nothing, so
          ' stations without a broadcast player are left alone.
          If qaeInfo?.Qae Is Nothing = False Then
            qaeInfo.Qae.OnAirControl.ControlMode = onAirSettings.ControlMode
            qaeInfo.Qae.OnAirControl.LockLevel = onAirSettings.LockLevel
            ' NoControl releases on-air control and MaintainOnAirControl requests it; any other
            ' mode keeps the player's current control state and only updates its mode and lock
            ' level.
            Select Case onAirSettings.ControlMode
              Case OnAirControl.ControlModeEnum.NoControl
                qaeInfo.Qae.OnAirControl.ReleaseOnAirControl(OnAirControl.ReleaseReasonEnum.Manual, False)
              Case OnAirControl.ControlModeEnum.MaintainOnAirControl
                qaeInfo.Qae.OnAirControl.RequestOnAirControl(OnAirControl.RequestReasonEnum.Manual, False)
              Case Else
                'Do nothing
            End Select
            qaeInfo.Qae.ForceQaeMode = My.Application.PlayoutSettings.Qae.ForceQaeMode
          End If
        Next

        onAirSettings = Nothing

        Dim connections = newSettings.Connections
        connections.CmdProcessorTcpListenerEnabled = wnd.PlayoutSettings.Connections.CmdProcessorTcpListenerEnabled
        connections.CmdProcessorTcpListenerPort = wnd.PlayoutSettings.Connections.CmdProcessorTcpListenerPort
        connections.CmdProcessorUdpListenerEnabled = wnd.PlayoutSettings.Connections.CmdProcessorUdpListenerEnabled
        connections.CmdProcessorUdpListenerPort = wnd.PlayoutSettings.Connections.CmdProcessorUdpListenerPort
        connections.CmdProcessorSerialPortEnabled = wnd.PlayoutSettings.Connections.CmdProcessorSerialPortEnabled
        connections.CmdProcessorSerialPort = wnd.PlayoutSettings.Connections.CmdProcessorSerialPort
        'Ensure that the command processor is using the new settings
        If My.Application.CommandProcessor Is Nothing = False Then
          ' Each of the three command processor channels is started or stopped to match its
          ' enabled flag. This happens only while a CommandProcessor exists, and the connection
          ' settings are saved either way.
          If connections.CmdProcessorTcpListenerEnabled = True Then
            ' A TimeSpan of -1 milliseconds is the .NET value for an infinite timeout.
            My.Application.CommandProcessor.StartTcpListener(connections.CmdProcessorTcpListenerPort, TimeSpan.FromMilliseconds(-1))
          Else
            My.Application.CommandProcessor.StopTcpListener()
          End If
          If connections.CmdProcessorUdpListenerEnabled = True Then
            My.Application.CommandProcessor.StartUdpClient(connections.CmdProcessorUdpListenerPort)
          Else
            My.Application.CommandProcessor.StopUdpClient()
          End If
          If connections.CmdProcessorSerialPortEnabled = True Then
            My.Application.CommandProcessor.StartSerialConnection(connections.CmdProcessorSerialPort)
          Else
            My.Application.CommandProcessor.StopSerialConnection()
          End If
        End If
        connections.ShowAnywhereConnectionCount = wnd.PlayoutSettings.Connections.ShowAnywhereConnectionCount
        connections.XKeysAllowOperationWhenLoggedOut = wnd.PlayoutSettings.Connections.XKeysAllowOperationWhenLoggedOut
        connections = Nothing

        'Logging
        newSettings.Logging.LogGoPressesInDirectory = wnd.PlayoutSettings.Logging.LogGoPressesInDirectory

        Dim directory = newSettings.Directory
        directory.RememberLastLoginName = wnd.PlayoutSettings.Directory.RememberLastLoginName
        directory.AllowCustomisation = wnd.PlayoutSettings.Directory.AllowCustomisation
        directory.AttemptAutoLoginOnStartup = wnd.PlayoutSettings.Directory.AttemptAutoLoginOnStartup
        directory.OnlyLoggedInUsersCanQuit = wnd.PlayoutSettings.Directory.OnlyLoggedInUsersCanQuit
        directory.CloseStationOnLogout = wnd.PlayoutSettings.Directory.CloseStationOnLogout

        ' Unlike the other groups, the update settings object is assigned whole from the dialog
        ' rather than copied field by field.
        newSettings.Updates.Settings = wnd.PlayoutSettings.Updates.Settings
        Dim updateSettings = newSettings.Updates
        ' Collapsed removes the separator and menu item from the layout entirely, so the menu
        ' leaves no gap while update checks are disabled.
        Me.CheckForUpdatesMenuSeparator.Visibility = If(updateSettings.Settings.IsEnabled, Visibility.Visible, Visibility.Collapsed)
        Me.CheckForUpdatesMenuItem.Visibility = If(updateSettings.Settings.IsEnabled, Visibility.Visible, Visibility.Collapsed)
        ' Marks the update settings as configured before the update handler is set up with them
        ' below.
        updateSettings.IsSettingsConfigured = True
        updateSettings = Nothing

        'Tell the DR app that the settings have been updated
        Await My.Application.SetupUpdateHandlerAsync

      End If


    End If
  End Sub

  Private Async Sub OpenImportWizard()
    ' The caller type is worked out from the current stack trace and sent with the event name so
    ' usage can be tracked by entry point.
    Dim callerType = DbCoreUIShared.GetDelegateCommandCallerType(New StackTrace)
    Dim eventInfo As New Dictionary(Of String, String) From {
      {"callerType", callerType.ToString}
    }
    Me._WindowWatcher.TrackEvent("OpenImportWizard", eventInfo, Nothing)

    ' WaitCursor is disposed at End Using. Because the wizard is shown modelessly with Show, the
    ' cursor returns as soon as the window opens, not when it closes.
    Using New WaitCursor(Me)
      ' Max clamps the first active station id to zero or above. For example, a returned value of
      ' -1 selects station 0.
      Dim stationInfo = My.Application.MyriadDatabase.Stations(ModGeneral.Max(My.Application.GetFirstActiveStationId, 0))
      Dim importer As New MediaImporter(Me.MyriadDatabase,
                                        Me.SharedSettings.ProfileName,
                                        stationInfo,
                                        Me.CurrentUser,
                                        False)
      ' The importer is initialised before it is handed to the wizard, so the wizard starts with
      ' loaded data.
      Await importer.InitialiseAsync
      Dim wizardWindow As New GaldeLio.MyriadDatabaseCore6.UI.MediaImportWizard.MediaImportWizardWindow(importer, Nothing, Me.MediaEngine, False) With {.Owner = Me}
      wizardWindow.Show()
    End Using

  End Sub

  Private Async Sub OpenUpdateMediaMetadataWizard()
    Dim callerType = DbCoreUIShared.GetDelegateCommandCallerType(New StackTrace)
    Dim eventInfo As New Dictionary(Of String, String) From {
      {"callerType", callerType.ToString}
    }
    Me._WindowWatcher.TrackEvent("OpenUpdateMediaMetadataWizard", eventInfo, Nothing)

    Using New WaitCursor(Me)
      ' Station selection matches the import wizard: the first active station id is clamped to
      ' zero or above.
      Dim stationInfo = My.Application.MyriadDatabase.Stations(ModGeneral.Max(My.Application.GetFirstActiveStationId, 0))
      Dim importer As New MediaImporter(Me.MyriadDatabase,
                                        Me.SharedSettings.ProfileName,
                                        stationInfo,
                                        Me.CurrentUser,
                                        True)
      ' The importer is built with True as its last argument here, unlike the import wizard, and
      ' is initialised before the update wizard window receives it.
      Await importer.InitialiseAsync
      Dim wizardWindow As New GaldeLio.MyriadDatabaseCore6.UI.MediaImportWizard.UpdateMediaInfoWizardWindow(importer, Me.MediaEngine, True) With {.Owner = Me}
      wizardWindow.Show()
    End Using

  End Sub

  Private Async Sub DisplayManageMediaInfoAsync()
    ' Scans the application's open windows. The first ManageMediaInfoWindow that is brought
    ' forward without error ends the method, so only one such window is normally created.
    For Each x As Window In My.Application.Windows
      If TypeOf x Is GaldeLio.MyriadPlayoutCore6.UI.ManageMediaInfoWindow Then
        ' An exception while restoring a window is swallowed, and the loop moves on; if no window
        ' is restored, a new one is created below.
        Try
          If x.IsVisible = False Then
            x.Show()
          End If
          If x.WindowState = WindowState.Minimized Then
            x.WindowState = WindowState.Normal
          End If
          x.Activate()
          ' Setting Topmost to True and then back to False raises the window above others without
          ' leaving it permanently on top.
          x.Topmost = True
          x.Topmost = False
          x.Focus()
          Exit Sub
        Catch ex As Exception
        End Try
      End If
    Next

    ' The wait cursor covers both the tile setup and the asynchronous load, and is released once
    ' the window has been shown.
    Using New WaitCursor
      Dim wnd As New GaldeLio.MyriadPlayoutCore6.UI.ManageMediaInfoWindow With {.Owner = Me}
      ' The new window is tied to the application's database and first active station before its
      ' information is loaded.
      My.Application.SetupViewTile(wnd,
                                   My.Application.MyriadDatabase,
                                   My.Application.GetFirstActiveStationId)
      ' Information is loaded before Show, so the window appears already populated.
      Await wnd.LoadInformationAsync()
      wnd.Show()
    End Using

  End Sub

#End Region

End Class
