' Opens one station for playout and connects it to the rest of the running application. It checks
' the station info, loads its settings and builds an ActiveStationInfo. It then sets up on-air
' control, external service connections, split management, the audio engine and the autoplayer,
' choosing which ones by station type and allowed features. Last, it registers the station and
' tells the main windows, view tiles and shared web service host about it. The order matters:
' connections must exist before the engine copies them, the split manager before the engine
' receives it, and AddActiveStation after the mixer check.
Imports System.ComponentModel
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections

Partial Public Class Application
    Inherits System.Windows.Application
    Implements GaldeLio.MyriadDatabaseCore6.IAppCallback
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Station Opening"
    ''' <summary>
    ''' Returns True when the station opens or is already open, and False for Nothing, a disabled
    ''' station or an unsupported type. silentMode turns the warning boxes off; the type warning
    ''' then goes to the console instead. A Nothing newMediaEngine falls back to the application's
    ''' own MediaEngine.
    ''' </summary>
    Friend Async Function OpenStationAsync(newStation As MyriadDatabaseCore6.StationInfo, newMediaEngine As MyriadMediaEngineCore6.MediaEngine, silentMode As Boolean) As Task(Of Boolean)
        Const DebugMode As DebugMode = DebugMode.Logic

        EnterMethod2(DebugMode, "")
        If newStation Is Nothing Then
            ExitMethod2(DebugMode, "no Station Info specified")
            Return False
        End If

        ' A second open of the same StationId counts as success, so callers can call this again
        ' without checking first.
        If ActiveStations.ContainsKey(newStation.StationId) Then
            ExitMethod2(DebugMode, "Station already open")
            Return True
        End If

        ' A disabled station is refused before any settings are read or objects are built.
        If Not newStation.IsEnabled Then
            If Not silentMode Then
                MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationValueIsNotEnabledSoCannotBeOpenedText, newStation.StationName), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
            ExitMethod2(DebugMode, "station is not enabled")
            Return False
        End If

        ' Only PlayoutFull and PlayoutSplitteSimpel pass this check; any other station type is
        ' rejected with a message that includes the type.
        If newStation.StationType <> StationInfo.StationTypeEnum.PlayoutFull AndAlso newStation.StationType <> GaldeLio.MyriadDatabaseCore6.StationInfo.StationTypeEnum.PlayoutSplitteSimpel Then
            Dim message As String = String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StationTypeFor01NotValidForThisVersionMyriadSoCannotBeOpenedText, newStation.StationName, newStation.StationType)
            If Not silentMode Then
                MessageBox.Show(message, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                Console.WriteLine(message)
            End If
            ExitMethod2(DebugMode, message)
            Return False
        End If


        Dim app As Application = My.Application

        Append($"opening station: '{newStation}'", DebugMode)
        Dim database = app.MyriadDatabase
        ' The refresh comes before the read, so the settings object used for the rest of the
        ' method comes from the refreshed state.
        database.RefreshStationSettings(newStation.StationId, Me.CmdLineSilent)

        Dim newStationSettings As StationSettings = database.GetStationSettings(newStation.StationId, Me.CmdLineSilent)
        ' Cloud setting requirements are applied to the loaded settings only while Azure storage
        ' is connected.
        If GaldeLio.MyriadDatabaseCore6.AzureMethods.AzureStorage.IsConnected Then
            newStationSettings.EnforceCloudSettingRequirements(False)
        End If

        ' Enabler info is read once and used three times: on the view model, to gate Ocp6
        ' connections and for split breaks and groups. It may be Nothing, which is why the later
        ' uses go through ?. access.
        Dim enablerCodeInfo As Stations.StationEnablerCodeInfo = Await database.ReadStationEnablerCodeAsync(newStation.StationId, True, False, silentMode)

        ' The last station id is stored before the station object is built, and no later step
        ' returns False.
        app.PlayoutSettings.LastStationId = newStation.StationId
        If newMediaEngine Is Nothing Then newMediaEngine = Me.MediaEngine

        ' The application passes itself in as a constructor argument, along with the shared
        ' hardware manager and directory database.
        Dim newStationInfo = New ActiveStationInfo(database, newStation, newMediaEngine, DirectCast(My.Application, Application).HardwareManager, My.Application.DirectoryDatabase, Me, Me.CmdLineSilent)
        If newStationInfo.StationInfoViewModel IsNot Nothing Then
            newStationInfo.StationInfoViewModel.EnablerCodeInfo = enablerCodeInfo
        End If
        ' currentStation and newStationInfo refer to the same object, so changes made through
        ' either name show in both.
        Dim currentStation = newStationInfo

        database.ScheduleStorage.ReadStationsItemCounts(currentStation.StationInfo.FamilyStationId, Me.CmdLineSilent)

        ' On-air setup runs only when the feature is allowed and the station object has an OnAir
        ' instance.
        If My.Application.AllowedFeatures.OnAirControl Then
            If currentStation.OnAir IsNot Nothing Then

                With currentStation.OnAir
                    ' A LocationId of 0 is treated as unset and replaced by the location from the
                    ' shared settings.
                    If .LocationId = 0 Then .LocationId = Me.SharedSettings.LocationId
                    ' When playout settings carry an on-air control section, its lock level and
                    ' control mode replace the station's own values.
                    If My.Application?.PlayoutSettings?.OnAirControl IsNot Nothing Then
                        .LockLevel = DirectCast(My.Application.PlayoutSettings, PlayoutSettingsCore).OnAirControl.LockLevel
                        .ControlMode = DirectCast(My.Application.PlayoutSettings, PlayoutSettingsCore).OnAirControl.ControlMode
                    End If

                    ' Shared mode reads the current controller and subscribes to database
                    ' notifications. Exclusive mode asks for control with the Startup reason.
                    ' Other modes leave control as it is.
                    Select Case .ControlMode
                        Case MyriadDatabaseCore6.OnAirControl.ControlModeEnum.Shared
                            .ReadCurrentController(True)
                            .RequestDatabaseNotifications()
                        Case MyriadDatabaseCore6.OnAirControl.ControlModeEnum.Exclusive
                            .RequestOnAirControl(MyriadDatabaseCore6.OnAirControl.RequestReasonEnum.Startup, My.Application.CmdLineSilent)
                        Case Else
                            'do nothing
                    End Select
                    ' Sending is switched on by default; the OACControl hardware lines below may
                    ' switch it off.
                    .IsSendingInformationUpdatesEnabled = True

                    ' Lines are handled in list order and later lines win. Enable copies the line
                    ' state directly, Enabled only turns sending on, and Disable only turns it
                    ' off. Example: Disable On then Enabled On ends True, while Enabled On then
                    ' Disable On ends False.
                    Dim assigns = (From l In My.Application.HardwareManager.LineAssignments
                                   Where l.Assignment.AssignmentType = MyriadPlayoutCore6.Hardware.HardwareManagerBase.LineAssignmentTypeEnum.OACControl
                                   Select l).ToList
                    If assigns.Any Then
                        For Each hardwareLine As MyriadPlayoutCore6.Hardware.HardwareManagerBase.LineAssignment In assigns
                            Select Case CType(hardwareLine.Assignment, MyriadPlayoutCore6.Hardware.OACControl).Action
                                Case MyriadPlayoutCore6.Hardware.OACControl.ActionEnum.Enable
                                    .IsSendingInformationUpdatesEnabled = (hardwareLine.State = GaldeLio.HardCoreClient6.HardwareLineStateEnum.On)
                                Case MyriadPlayoutCore6.Hardware.OACControl.ActionEnum.Enabled
                                    If hardwareLine.State = GaldeLio.HardCoreClient6.HardwareLineStateEnum.On Then
                                        .IsSendingInformationUpdatesEnabled = True
                                    End If
                                Case MyriadPlayoutCore6.Hardware.OACControl.ActionEnum.Disable
                                    If hardwareLine.State = GaldeLio.HardCoreClient6.HardwareLineStateEnum.On Then
                                        .IsSendingInformationUpdatesEnabled = False
                                    End If
                                Case Else
                                    'do nothing
                            End Select
                        Next
                    End If


                End With

                ' Training stations get no external service connections.
                If Not currentStation.StationInfo.IsTrainingStation Then
                    ' The station id is passed to MyriadConnectionBase before any connection for
                    ' this station is created.
                    MyriadConnectionBase.CheckAddStation(newStation.StationId)

                    'Myriad 4 or 5 service connections
                    Dim netConnections As New List(Of MyriadConnectionBase)

                    ' Each enabled MyriadService connection setting becomes a service connection
                    ' that shares the station's OnAir object.
                    For Each connSetting As Stations.Settings.Connections.SettingsBase In newStationSettings.Connections.Where(Function(c) c.ConnectionType = GaldeLio.MyriadCore6.Connections.ConnectionTypeEnum.MyriadService And c.EffectiveEnabled)

                        Dim myriadConnection As New BREncoder1ServiceConnection(newStation.StationId) With {.Settings = connSetting}
                        myriadConnection.OnAirControl = currentStation.OnAir
                        netConnections.Add(myriadConnection)
                    Next
                    ' Ocp6 connections are added only when the enabler info grants Ocp. A Nothing
                    ' enabler info gives Nothing here, which the If treats as False.
                    If enablerCodeInfo?.Ocp Then
                        For Each connSetting As Stations.Settings.Connections.SettingsBase In newStationSettings.Connections.Where(Function(c) c.ConnectionType = GaldeLio.MyriadCore6.Connections.ConnectionTypeEnum.Ocp6 And c.EffectiveEnabled)
                            Dim ocpDepontConnection As New Connections.Ocp6Connection(newStation.StationId) With {.Settings = connSetting}
                            ocpDepontConnection.OnAirControl = currentStation.OnAir
                            netConnections.Add(ocpDepontConnection)
                        Next
                    End If

                    ' The collected connections are added to the station's ExternalConnections,
                    ' which the engine and split player read later.
                    If netConnections.Count > 0 Then currentStation.ExternalConnections.AddRange(netConnections)

                End If

            End If


        End If

        ' What gets started next depends on the station type checked at the top of the method.
        Select Case currentStation.StationInfo.StationType
            Case StationInfo.StationTypeEnum.PlayoutFull
                ' For full playout, the split manager and engine are created only when the
                ' LogPlayout feature is allowed.
                If My.Application.AllowedFeatures.LogPlayout Then
                    If Not currentStation.StationInfo.IsTrainingStation Then

                        ' Only the master split types get a split manager, looked up by the split
                        ' external reference. If the lookup returns Nothing, the station keeps no
                        ' split manager.
                        Select Case newStationSettings.Split.SplitType
                            Case StationSettings.SplitSettingsClass.SplitTypeEnum.LocalMaster,
                                 StationSettings.SplitSettingsClass.SplitTypeEnum.Master,
                                 StationSettings.SplitSettingsClass.SplitTypeEnum.RemoteMaster
                                Dim splitMgr As MyriadPlayoutCore6.Connections.MyriadNetwork.ISplitManager = MyriadPlayoutCore6.Splits.SplitManagers.GetOrCreateManager(database, newStationSettings.Split.ExternalReference, newStation.StationId)

                                If splitMgr IsNot Nothing Then
                                    currentStation.SplitManager = splitMgr
                                    currentStation.SplitManager.Settings = newStationSettings.Split

                                    If newStationSettings.Split.SplitType = StationSettings.SplitSettingsClass.SplitTypeEnum.RemoteMaster Then
                                        Dim splitMasterIsLocal As Boolean = True
                                        ' A nonzero DWORD counts as True. A slash at position 0
                                        ' fails the > 0 test, so the whole address is then checked
                                        ' by the ElseIf.
                                        If BRRegistry.ReadDWord(CType(Microsoft.Win32.RegistryHive.LocalMachine, BRRegistry.HiveConstants), PlayoutSettingsCore.SharedHkcuRegistryKey & "\ServiceConnections", "UseProfileAsServiceAddressSuffix", 0) AndAlso newStationSettings.Split.MasterComputerAddress.IndexOf("/", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                                            Dim addressParts As String() = newStationSettings.Split.MasterComputerAddress.Split("/")

                                            If IsLocalIpAddress(addressParts(0)) AndAlso String.Equals(addressParts(1), My.Application.SharedSettings.ProfileName, StringComparison.InvariantCultureIgnoreCase) Then
                                                splitMasterIsLocal = False
                                            End If
                                        ElseIf IsLocalIpAddress(newStationSettings.Split.MasterComputerAddress) Then
                                            splitMasterIsLocal = False
                                        End If

                                        If splitMasterIsLocal Then
                                            ' Existing remote masters are removed before adding,
                                            ' so the manager holds exactly one RemoteSplitMaster
                                            ' for these settings.
                                            splitMgr.RemoveAllRemoteSplitMasters()
                                            splitMgr.AddSplit(New MyriadPlayoutCore6.Splits.RemoteSplitMaster(database, newStation.StationId, database.GetStationAttributesId(newStation.StationId), newStationSettings.Split))
                                        End If
                                    End If

                                End If
                        End Select


                        ' The manager shares the station's OnAir object whether it was just
                        ' created or already existed.
                        If currentStation.SplitManager IsNot Nothing Then
                            currentStation.SplitManager.OnAirControl = currentStation.OnAir
                        End If
                    End If

                    If Not currentStation.StationInfo.IsTrainingStation Then


                        ' The engine gets its own list copy, so connections added to
                        ' ExternalConnections after this point do not reach the engine.
                        Dim externalConnections As New List(Of MyriadConnectionBase)
                        For Each cxn As MyriadConnectionBase In currentStation.ExternalConnections
                            externalConnections.Add(cxn)
                        Next
                        currentStation.Qae = New MyriadPlayoutCore6.QnxtAudioEngine(database, newMediaEngine, currentStation.SplitManager, externalConnections, currentStation.HardwareManager, My.Application.CommandProcessor)
                    Else
                        ' A training station's engine gets no split manager, connections, hardware
                        ' manager or command processor.
                        currentStation.Qae = New MyriadPlayoutCore6.QnxtAudioEngine(database, newMediaEngine, Nothing, Nothing, Nothing, Nothing)
                    End If

                    ' The engine is configured after construction. Its QaeState object is then
                    ' handed to the station log, so both share it.
                    With currentStation.Qae
                        .StationId = newStationInfo.StationInfo.StationId
                        .AppCallback = My.Application
                        .PlayoutSettings = My.Application.PlayoutSettings
                        .SharedSettings = My.Application.SharedSettings
                        .ForceQaeMode = My.Application.PlayoutSettings.Qae.ForceQaeMode

                        currentStation.MyriadLog.QaeState = .QaeState
                    End With

                End If

                ' The autoplayer is fully prepared before Start. Its media engine is created with
                ' the media location resolver, settings are read, and the context is published to
                ' the view model.
                If AllowedFeatures.AutoPlayer Then
                    '### Start Autoplayer Engine ###
                    currentStation.AutoPlayerContext = New MyriadPlayoutCore6.AutoPlayer.AutoPlayerContext With {.MyriadDatabase = database,
                                                       .StationId = newStationInfo.StationInfo.StationId,
                                                      .CmdLineSilent = CmdLineSilent,
                                                       .DirectoryDatabase = My.Application.DirectoryDatabase,
                                                       .SharedSettings = My.Application.SharedSettings}
                    currentStation.AutoPlayerContext.AutoPlayerEngine = New MyriadPlayoutCore6.AutoPlayer.AutoPlayerEngine(currentStation.AutoPlayerContext, newMediaEngine.Settings)


                    Await currentStation.AutoPlayerContext.AutoPlayerEngine.CreateMediaEngineAsync(AddressOf ResolveMediaLocationAsync, MyriadMediaEngineCore6.MediaEngine.PlayerTypeEnum.Showy, "")

                    Dim autoPlayerSettings As New MyriadPlayoutCore6.AutoPlayer.AutoPlayerSettings(currentStation.AutoPlayerContext)
                    Dim doReload As Integer = CInt(Await autoPlayerSettings.ReadAsync(currentStation.AutoPlayerContext))

                    currentStation.AutoPlayerContext.Settings = autoPlayerSettings
                    ' The application has one AutoPlayerViewModel, so each station opened with
                    ' this feature replaces the context; the last one opened wins.
                    DirectCast(My.Application, Application).AutoPlayerViewModel.Context = currentStation.AutoPlayerContext
                    currentStation.AutoPlayerContext.AutoPlayerEngine.Start()
                    '### End Autoplayer engine start
                End If
            ' A PlayoutSplitteSimpel station runs a local split player instead of the engine. Its
            ' split breaks and groups come from the enabler info and are Nothing when that info is
            ' missing.
            Case StationInfo.StationTypeEnum.PlayoutSplitteSimpel


                currentStation.LocalSplitPlayer = New MyriadPlayoutCore6.Splits.LocalSplitPlayer(database, newStationInfo.StationInfo.StationId, database.GetStationAttributesId(newStationInfo.StationInfo.StationId), newMediaEngine, newStationSettings.Split, enablerCodeInfo?.SplitBreaks, enablerCodeInfo?.SplitGroups)
                currentStation.LocalSplitPlayer.OnAir = currentStation.OnAir

                ' Only connections that implement IMyriadConnection are passed to the split
                ' player, plus the split manager when one is set.
                If currentStation.ExternalConnections IsNot Nothing Then
                    currentStation.LocalSplitPlayer.ExternalConnections.AddRange((From c In currentStation.ExternalConnections Where TypeOf c Is MyriadPlayoutCore6.Connections.IMyriadConnection))
                    If currentStation.SplitManager IsNot Nothing Then currentStation.LocalSplitPlayer.ExternalConnections.Add(currentStation.SplitManager)
                End If

                ' On a True result, the player is added to a split manager found by external
                ' reference. A failed result is reported, and a Nothing result is ignored.
                Dim splitStartResult As BooleanResult = Await currentStation.LocalSplitPlayer.StartupAsync(silentMode)
                If splitStartResult IsNot Nothing AndAlso splitStartResult.Result Then
                    Dim newStationId As Integer = newStationInfo.StationInfo.StationId
                    Dim newSplitMgr As MyriadPlayoutCore6.Connections.MyriadNetwork.ISplitManager = MyriadPlayoutCore6.Splits.SplitManagers.GetOrCreateManager(database, newStationSettings.Split.ExternalReference, newStationId)

                    If newSplitMgr IsNot Nothing Then
                        currentStation.SplitManager = newSplitMgr
                        ' Settings and OnAirControl are filled only when empty, so a manager
                        ' returned already populated keeps its existing values.
                        If currentStation.SplitManager.Settings Is Nothing Then currentStation.SplitManager.Settings = newStationSettings.Split
                        If currentStation.SplitManager.OnAirControl Is Nothing Then currentStation.SplitManager.OnAirControl = currentStation.OnAir


                        newSplitMgr.AddSplit(currentStation.LocalSplitPlayer)
                    End If
                ElseIf Not splitStartResult Is Nothing Then
                    ReportError(Me, MyriadPlayoutCore6.My.Resources.PlayoutStringResources.StartingSplitPlayerText, splitStartResult.FailOrExceptionMessage, silentMode)
                End If
            Case Else
                'Nothing thing more to start
        End Select


        ' With multi-station enabled, each station gets its own web service host with its smart
        ' info engine. Otherwise, all stations share a single host.
        If Me.PlayoutSettings.MultiStationEnabled Then
            currentStation.WebServiceHost = New Connections.WebServiceHost(Me.PlayoutSettings, currentStation.MyriadDatabase, currentStation.MediaEngine, currentStation.StationInfo.StationId, Me.SmartInfoEngines?.GetEngine(currentStation.StationInfo.StationId, currentStation.StationInfo.StationId, Me.CmdLineSilent))
        Else
            currentStation.WebServiceHost = My.Application.SharedWebServiceHost
        End If

        ' This count is checked before AddActiveStation, so only the first station opened receives
        ' the mixer interface.
        If My.Application.ActiveStations.Count = 0 Then
            currentStation.MixerInterface = My.Application.MixerInterface
        End If

        If currentStation.MyriadLog IsNot Nothing Then
            Dim logStationSettings = currentStation.MyriadLog.StationSettings
        End If

        ' The station is registered before the split master connection and the window and tile
        ' updates below.
        My.Application.AddActiveStation(newStationInfo)


        ' For split stations with LogPlayout, a remote split master connection is made when the
        ' settings ask for one.
        If My.Application.AllowedFeatures.LogPlayout AndAlso currentStation.StationInfo.StationType = StationInfo.StationTypeEnum.PlayoutSplitteSimpel Then
            Dim splitManager As MyriadPlayoutCore6.Splits.SplitManager = TryCast(currentStation.SplitManager, MyriadPlayoutCore6.Splits.SplitManager)

            If splitManager IsNot Nothing Then


                With newStationSettings.Split
                    If .ConnectToSplitMaster Then
                        If splitManager.Settings Is Nothing Then splitManager.Settings = newStationSettings.Split

                        Dim connectToRemoteSplitMaster As Boolean = True

                        ' This uses the same local-address test as the RemoteMaster case above; a
                        ' master on this machine means no remote connection is made.
                        If BRRegistry.ReadDWord(CType(Microsoft.Win32.RegistryHive.LocalMachine, BRRegistry.HiveConstants), PlayoutSettingsCore.SharedHkcuRegistryKey & "\ServiceConnections", "UseProfileAsServiceAddressSuffix", 0) AndAlso newStationSettings.Split.MasterComputerAddress.IndexOf("/", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                            Dim addressParts As String() = newStationSettings.Split.MasterComputerAddress.Split("/")

                            If IsLocalIpAddress(addressParts(0)) AndAlso String.Equals(addressParts(1), My.Application.SharedSettings.ProfileName, StringComparison.InvariantCultureIgnoreCase) Then
                                connectToRemoteSplitMaster = False
                            End If
                        ElseIf IsLocalIpAddress(newStationSettings.Split.MasterComputerAddress) Then
                            connectToRemoteSplitMaster = False
                        End If

                        If connectToRemoteSplitMaster Then


                            ' A client is created and connected only when none exists. An existing
                            ' client at a different address is left in place and a warning is
                            ' shown.
                            If splitManager.RemoteSplitMasterConnection Is Nothing Then
                                splitManager.RemoteSplitMasterConnection = New MyriadPlayoutCore6.Connections.SignalR.PlayoutManagerClient(GaldeLio.MyriadCore6.Connections.ClientApplicationTypeEnum.MyriadPlayoutSplitSimpel, LocationInfo.SoftwareTypeEnum.Unset)

                                Await splitManager.RemoteSplitMasterConnection.ConnectBySplitExternalReferenceAsync(.MasterComputerAddress, .ExternalReference, silentMode)
                            Else
                                If Not String.Equals(DirectCast(splitManager.RemoteSplitMasterConnection, MyriadPlayoutCore6.Connections.SignalR.RemoteClientConnectionBase).ServerAddress, .MasterComputerAddress, StringComparison.InvariantCultureIgnoreCase) Then
                                    '### Already connected to a split master, resulting from shared web service? ###
                                    Dim message As String = String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.ValueCannotConnectToRemoteMyriadPlayoutSplitStationOn1BecauseMyriadAlreadyConnectingTo2Text, newStation.StationName, .MasterComputerAddress, DirectCast(splitManager.RemoteSplitMasterConnection, MyriadPlayoutCore6.Connections.SignalR.RemoteClientConnectionBase).ServerAddress)
                                    If Not silentMode Then
                                        MessageBox.Show(message, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                                    Else
                                        Console.WriteLine(message)
                                    End If
                                    '### End already connected ###
                                End If
                            End If

                            ' A connection is requested both after a new client is created and
                            ' when one already existed.
                            splitManager.RequestConnection(silentMode)
                        End If
                    End If
                End With
            End If
        End If

        ' Only the alias is cleared; newStationInfo still holds the station for the window and
        ' tile updates that follow.
        currentStation = Nothing

        '### Update MainWindow View ###
        app.AllMainWindows.OfType(Of IMainWindow).ToList.ForEach(Sub(main) main.ProcessStationOpened(newStationInfo))

        ' Only tiles of the listed interfaces are considered. A Qae tile is reached only if it
        ' also implements one of these. The result is Nothing when the application or its tile
        ' list is Nothing.
        Dim activeTilesToAdd As List(Of GaldeLio.MyriadDatabaseCore6.IViewTile) = If(My.Application?.ActiveTiles?.Where(Function(t) TypeOf t Is GaldeLio.MyriadDatabaseCore6.IViewTileDatabaseBasic OrElse TypeOf t Is GaldeLio.MyriadDatabaseCore6.IViewTileDatabase OrElse TypeOf t Is GaldeLio.MyriadPlayoutCore6.UI.IViewTileSplitStation OrElse TypeOf t Is GaldeLio.MyriadPlayoutCore6.UI.IViewTileSplitManager OrElse TypeOf t Is GaldeLio.MyriadDatabaseCore6.IViewTileStation OrElse TypeOf t Is GaldeLio.MyriadPlayoutCore6.UI.AutoPlayer.IViewAutoPlayer).ToList, Nothing)
        If activeTilesToAdd IsNot Nothing AndAlso activeTilesToAdd.Count > 0 Then
            For Each t As GaldeLio.MyriadDatabaseCore6.IViewTile In activeTilesToAdd
                If TypeOf t Is GaldeLio.MyriadDatabaseCore6.IViewTileStation Then
                    With DirectCast(t, GaldeLio.MyriadDatabaseCore6.IViewTileStation)
                        ' A LockToStationId of -1 means the tile is unlocked and follows the new
                        ' station. The attributes id is refreshed for every station tile, locked
                        ' ones included.
                        If .LockToStationId = -1 Then .StationId = newStationInfo.StationInfo.StationId
                        .AttributesStationId = database.GetStationAttributesId(.StationId)
                    End With
                End If

                Dim qaeTile As GaldeLio.MyriadPlayoutCore6.UI.IViewTileQae = TryCast(t, GaldeLio.MyriadPlayoutCore6.UI.IViewTileQae)
                If qaeTile IsNot Nothing Then
                    With qaeTile
                        ' Qae and split player tiles are wired only when their StationId already
                        ' matches the new station.
                        If .StationId = newStationInfo.StationInfo.StationId Then .Qae = newStationInfo.Qae
                    End With
                End If

                Dim autoplayerViewTile As GaldeLio.MyriadPlayoutCore6.UI.AutoPlayer.IViewAutoPlayer = TryCast(t, GaldeLio.MyriadPlayoutCore6.UI.AutoPlayer.IViewAutoPlayer)
                If autoplayerViewTile IsNot Nothing Then
                    autoplayerViewTile.ViewModel = My.Application.AutoPlayerViewModel
                End If

                Dim splitStationTile As GaldeLio.MyriadPlayoutCore6.UI.IViewTileSplitStation = TryCast(t, GaldeLio.MyriadPlayoutCore6.UI.IViewTileSplitStation)
                If splitStationTile IsNot Nothing Then
                    With splitStationTile
                        If .StationId = newStationInfo.StationInfo.StationId Then .SplitPlayer = newStationInfo.LocalSplitPlayer
                    End With
                End If

                Dim splitManagerTile As GaldeLio.MyriadPlayoutCore6.UI.IViewTileSplitManager = TryCast(t, GaldeLio.MyriadPlayoutCore6.UI.IViewTileSplitManager)
                If splitManagerTile IsNot Nothing Then
                    With splitManagerTile
                        ' The split manager is given to the tile only when it is the concrete
                        ' SplitManager type and the tile's StationId matches.
                        If newStationInfo?.SplitManager Is Nothing = False Then

                            If TypeOf newStationInfo.SplitManager Is GaldeLio.MyriadPlayoutCore6.Splits.SplitManager Then

                                If .StationId = newStationInfo.StationInfo.StationId Then .SplitManager = newStationInfo.SplitManager
                            End If
                        End If

                    End With
                End If
            Next
        End If

        ' Other clients of the shared host are told the station opened, and license data is
        ' updated with the new station set.
        Me.SharedWebServiceHost?.SendStationOpened(newStation)
        Me.UpdateLicenseManagerAppData()
        ' Message boxes are turned back on unless the application was started silent from the
        ' command line.
        If Not app.CmdLineSilent Then app.SuppressApplicationMessageBoxes = False

        app = Nothing

        ExitMethod2(DebugMode, "Completed")
        Return True
    End Function


#End Region

End Class
