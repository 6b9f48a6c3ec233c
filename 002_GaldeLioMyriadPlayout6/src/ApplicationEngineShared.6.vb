' Picks which radio stations to open when the playout application starts or the user asks to
' change station, then opens them. In single-station mode, any open station is closed first, after
' a confirmation prompt unless silent. Candidates come from a forced id, the multi-station
' profile, a /StationId command-line switch, the startup settings, or a selection window, in that
' order of preference. Each candidate is paired with the media engine it will play through. The
' pairs are then opened in order of station type and id. IsSelectingStationProcessActive is raised
' while candidates are gathered and lowered on most exit paths.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MyriadConnection
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Connections.MyriadNetwork
Imports GaldeLio.MyriadPlayoutCore6.MultiStation
Imports GaldeLio.MyriadPlayoutCore6.Splits
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports GaldeLio.Licensing6
Imports System.Windows

Partial Public Class Application
    Inherits System.Windows.Application


    ''' <summary>
    ''' Returns True if at least one station opened. Returns False if the user refuses or cancels,
    ''' if the current station cannot be closed, or if nothing could be chosen or opened. silentMode
    ''' suppresses message boxes, but the close and the switch to multi-station mode still happen.
    ''' </summary>
    Friend Async Function PromptOpenStationAsync(reason As LoginReasonEnum, forceStationId As Integer, silentMode As Boolean) As Task(Of Boolean)
        Debug.EnterMethod(DebugMode.Unusual)
        Dim app = My.Application

        ' Only one station may be open outside multi-station mode, so the existing one must be
        ' closed before another opens.
        If app.PlayoutSettings.MultiStationEnabled = False AndAlso app.ActiveStations.Count > 0 Then
            If silentMode = False Then
                Dim defaultStation = My.Application?.ActiveStations.Values.FirstOrDefault


                ' A running QAE log blocks the change outright, even before the user is asked to
                ' confirm.
                If defaultStation?.Qae?.QaeState IsNot Nothing AndAlso defaultStation.Qae?.QaeState?.IsRunning = True Then
                    MessageBox.Show(MyriadDatabaseCore6.My.Resources.DatabaseResources.YouCannotCloseStationBecauseLogRunningChangeToStandbyThenTryAgainText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Debug.ExitMethod(DebugMode.Unusual, "QAE Active, change refused")
                    Return False
                End If

                ' The default button is No, so pressing Enter keeps the current station.
                If MessageBox.Show(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.AreYouSureYouWantToCloseCurrentStationToOpenNewOneThisWillNotStopAudioPlayingLogWillNotContinueToPlayRunningText, vbCrLf), GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.No Then
                    Debug.ExitMethod(DebugMode.Unusual, "User refused closing of existing station")
                    Return False
                End If
            End If
            ' A failed close aborts the whole change, leaving the existing station as it was.
            If Await CloseStationAsync(My.Application.ActiveStations.Values.FirstOrDefault, CloseStationReasonEnum.ChangingStation, False) = False Then
                Debug.ExitMethod(DebugMode.Unusual, "Station couldn't be closed")
                Return False
            End If
        End If


        ' Each entry pairs a station with its engine: either the shared application engine or a
        ' dedicated one created below.
        Dim stationsToOpen As New List(Of Tuple(Of StationInfo, MyriadMediaEngineCore6.MediaEngine))

        Dim db = app.MyriadDatabase

        app.IsSelectingStationProcessActive = True

        app.AppMetrics.TrackEvent("PromptOpenStation",
                                              Metrics.GetPropertiesFromPairsArray("reason", reason.ToString), Nothing)

        'Any forced station is opened first


        If forceStationId >= 0 Then
            ' A forced id is honoured only in single-station mode. An exception from the lookup is
            ' swallowed and simply leaves the list unchanged.
            If app.PlayoutSettings.MultiStationEnabled = False Then
                Try
                    Dim si = db.Stations(forceStationId)
                    If si IsNot Nothing Then
                        stationsToOpen.Add(New Tuple(Of StationInfo, MyriadMediaEngineCore6.MediaEngine)(si, MediaEngine))
                    End If
                Catch ex As Exception
                End Try

            End If

        End If

        Select Case reason
            Case LoginReasonEnum.AutoStartup

                ' A licence with splits but no QAE stations converts the profile to multi-station
                ' mode. It registers the first enabled split station with its own engine and saves
                ' the profile, so the multi-station branch below opens that station in this same
                ' call.
                If app.PlayoutSettings.MultiStationEnabled = False AndAlso AllowedFeatures.MaximumNumberQae = 0 AndAlso AllowedFeatures.MaximumNumberSplits > 0 Then

                    Dim stations = (From s In db.Stations.Values Where s.StationType = StationInfo.StationTypeEnum.Splits AndAlso s.IsEnabled = True).ToList

                    If stations.Count = 0 Then
                        If silentMode = False Then
                            MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YourLicenseOnlyAllowsSplitLicensesThereAreNoSplitStationsCurrentlyInYourDatabaseText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                        End If
                        Console.WriteLine(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.CannotOpenSplitStationNoSplitStationsInDatabaseText)
                        Debug.ExitMethod(DebugMode.Unusual, "No Split Stations")
                        Return False
                    End If
                    If silentMode = False Then
                        MessageBox.Show(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.YourLicenseOnlyAllowsSplitLicensesSoMyriadWillNowAutomaticallySwitchIntoMultiStationModeText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                    app.PlayoutSettings.MultiStationEnabled = True
                    app.PlayoutSettings.MultiStation.Stations.Add(New MultiStation.MultiStationSettings With {
                                                                  .MediaEngineMode = MediaEngineModeEnum.PerStation,
                                                                  .StationId = stations.First.StationId})
                    app.PlayoutSettings.SaveProfile()

                End If

                ' Without multi-station stations configured, control falls to the Else branch,
                ' which uses the command line or the startup settings.
                If app.PlayoutSettings.MultiStationEnabled = True AndAlso app.PlayoutSettings.MultiStation.Stations.Count > 0 Then

                    For Each si In app.PlayoutSettings.MultiStation.Stations
                        ' Skips a station already queued, for example a forced one, so it is never
                        ' opened twice.
                        If stationsToOpen.Any(Function(st) (st.Item1.StationId = si.StationId)) Then
                            Continue For
                        End If
                        Try
                            Dim pestation = db.Stations(si.StationId)

                            If pestation IsNot Nothing Then

                                ' The limit depends on the station type: split stations use
                                ' MaximumNumberSplits, all others MaximumNumberQae. A limit of 0
                                ' makes the comparison 0 < 0 false, so the station is reported
                                ' through Debug.ReportError instead of queued.
                                Dim stCount As Integer = If(pestation.StationType = StationInfo.StationTypeEnum.Splits, AllowedFeatures.MaximumNumberSplits, AllowedFeatures.MaximumNumberQae)
                                If stationsToOpen.Where(Function(st) (st.Item1.StationId = pestation.StationId)).Count < stCount Then
                                    If pestation.StationType = StationInfo.StationTypeEnum.Splits Then
                                        ' Split stations always get their own engine; this
                                        ' overwrites the mode on the stored settings entry itself.
                                        si.MediaEngineMode = MultiStation.MediaEngineModeEnum.PerStation
                                    End If
                                    Dim stationEngine = app.MediaEngine
                                    Select Case si.MediaEngineMode
                                        Case MultiStation.MediaEngineModeEnum.SingleEngine
                                            ' With a shared engine, only the first station to
                                            ' claim it sets its StationId; -1 marks it as
                                            ' unclaimed.
                                            If app.MediaEngine.StationId = -1 Then
                                                app.MediaEngine.StationId = si.StationId
                                            End If
                                        Case MultiStation.MediaEngineModeEnum.PerStation
                                            ' A dedicated engine loads a profile chosen by the
                                            ' station's suffix. Its profile type is MultiStation
                                            ' for splits and Playout otherwise.
                                            Dim filenameSuffix As String = GetPerStationFilenameSuffix(pestation)
                                            Dim lptype As MediaEngineSettings.LoadProfileAppTypeEnum = MediaEngineSettings.LoadProfileAppTypeEnum.Playout
                                            If pestation.StationType = StationInfo.StationTypeEnum.Splits Then
                                                lptype = MediaEngineSettings.LoadProfileAppTypeEnum.MultiStation
                                            End If
                                            stationEngine = Await CreateDedicatedMediaEngineAsync(lptype, filenameSuffix, pestation)
                                            stationEngine.StationId = si.StationId

                                    End Select

                                    stationsToOpen.Add(New Tuple(Of StationInfo, MyriadMediaEngineCore6.MediaEngine)(pestation, stationEngine))
                                Else
                                    Debug.ReportError(String.Format(MyriadPlayoutCore6.My.Resources.PlayoutStringResources.OpeningStationId0BecauseYourLicenseAllowsMaximumStationsToBeOpenedText, si.StationId, stCount, pestation.StationType), Nothing, silentMode)
                                End If
                            End If
                        Catch ex As Exception
                        End Try


                    Next

                Else

                    ' Reads the value following /StationId= on the command line. A non-numeric
                    ' value makes CInt throw, and the Catch ignores it.
                    Dim StationIdFromCmdLine As String = GetStringSection2(Environment.CommandLine, "/StationId", "=", False, " ", True)
                    If StationIdFromCmdLine > "" Then
                        Try
                            Dim si = db.Stations(CInt(StationIdFromCmdLine))
                            If si IsNot Nothing Then
                                stationsToOpen.Add(New Tuple(Of StationInfo, MyriadMediaEngineCore6.MediaEngine)(si, MediaEngine))
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    If stationsToOpen.Count = 0 Then
                        ' This is reached only when neither the command line nor a forced id
                        ' produced a station.
                        Select Case app.PlayoutSettings.Startup.AutoOpenStation
                            Case PlayoutSettingsCore.OpenOnStartupEnum.NeverOpen
                                ' NeverOpen ends the call without showing the selection window.
                                app.IsSelectingStationProcessActive = False
                                Debug.ExitMethod(DebugMode.Unusual, "Set to never open a station at startup")
                                Return False
                            Case PlayoutSettingsCore.OpenOnStartupEnum.OpendDefinedStation
                                Dim si As StationInfo = Nothing
                                db.Stations.TryGetValue(app.PlayoutSettings.Startup.InitialStationId, si)
                                If si IsNot Nothing Then
                                    stationsToOpen.Add(New Tuple(Of StationInfo, MyriadMediaEngineCore6.MediaEngine)(si, MediaEngine))
                                End If
                            Case Else

                                ' This is used for the automatic choice: only enabled Standard
                                ' stations are counted, and one is opened automatically only when
                                ' exactly one exists. With two or more, nothing is queued and the
                                ' selection window appears.
                                Dim availableStations = (From s In db.Stations.Values Where s.StationType = StationInfo.StationTypeEnum.Standard And s.IsEnabled = True)

                                If availableStations.Count = 1 Then
                                    Dim station As StationInfo = availableStations.FirstOrDefault
                                    If station IsNot Nothing Then
                                        stationsToOpen.Add(New Tuple(Of StationInfo, MyriadMediaEngineCore6.MediaEngine)(station, MediaEngine))
                                    End If
                                End If
                        End Select

                    End If

                End If

        End Select


        ' This also covers every reason other than AutoStartup when no station was forced: the
        ' user then picks a station manually.
        If stationsToOpen.Count = 0 Then
            Try

                ' On-air details are shown only when on-air control is Active, and the last used
                ' station is preselected.
                Dim params As New SelectStationWindow.SelectStationParams With {.ShowOnAirInformation = If(My.Application.PlayoutSettings.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.Active, True, False), .SelectedStationId = My.Application.PlayoutSettings.LastStationId}
                Try
                    ' The user's station restrictions apply only to users who cannot edit database
                    ' settings. An error while building the hidden list is ignored, and the window
                    ' opens with whatever was hidden so far.
                    If CurrentUser?.MyriadPermissions IsNot Nothing AndAlso CurrentUser.MyriadPermissions.General.CanEditDatabaseSettings = False AndAlso CurrentUser.MyriadPermissions.Log.RestrictStationAccess = True Then
                        Dim perms = CurrentUser.MyriadPermissions
                        For Each sid In db.Stations.Keys
                            If perms.CanUserAccessStation(db.DatabaseName, sid) = False Then
                                params.HideStationIds.Add(sid)
                            End If
                        Next


                    End If
                Catch ex As Exception
                End Try


                ' A negative id means the user cancelled the window.
                Dim stationId As Integer = SelectStationWindow.Show(app.MainWindow, db, StationInfo.StationTypeEnum.Standard, params)

                If stationId < 0 Then
                    app.IsSelectingStationProcessActive = False
                    Return False
                End If

                ' The chosen station is re-read from the database rather than taken from the
                ' cached Stations collection.
                Dim si As StationInfo = Await db.ReadStationInfoAsync(stationId, silentMode)

                If si Is Nothing Then
                    app.IsSelectingStationProcessActive = False
                    Debug.ExitMethod(DebugMode.Unusual, $"Failed to read StationId {stationId}")
                    Return False
                End If

                stationsToOpen.Add(New Tuple(Of StationInfo, MyriadMediaEngineCore6.MediaEngine)(si, MediaEngine))

            Catch ex As Exception
                app.IsSelectingStationProcessActive = False
                Debug.ExitMethod(DebugMode.Unusual, "Failed")
                Return False
            End Try
        End If

        If stationsToOpen.Count > 0 Then
            Dim opens As Boolean = False

            Dim openSplitManager As Boolean = False
            ' The order is by station type, then by id, so stations of the same type open together
            ' in a predictable order. The open uses CmdLineSilent rather than silentMode.
            For Each s In (From sto In stationsToOpen Order By sto.Item1.StationType, sto.Item1.StationId).ToList

                ' A single successful open is enough to make the method return True; failures of
                ' the others do not change the result.
                If Await My.Application.OpenStationAsync(s.Item1, s.Item2, CmdLineSilent) = True Then
                    opens = True
                    If s.Item1.StationType = StationInfo.StationTypeEnum.Splits Then
                        openSplitManager = True
                    End If
                End If
            Next

            ' Split managers are told to report their available split groups once, after all split
            ' stations have opened, instead of once for each station.
            If openSplitManager = True Then
                For Each s In SplitManagers.GetAllSplitManagers
                    s.ReportAvailableSplitGroupsAsync(True)
                Next
            End If

            app.IsSelectingStationProcessActive = False
            Debug.ExitMethod(DebugMode.Unusual, "result:" & opens.ToString)
            Return opens
        Else
            app.IsSelectingStationProcessActive = False
            Debug.ExitMethod(DebugMode.Unusual, "result: failed")
            Return False
        End If

    End Function


End Class
