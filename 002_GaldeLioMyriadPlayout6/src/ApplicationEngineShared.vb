' Part of the WPF application class that connects shared services. Segue editor status
' notifications become hardware status lines, and hardware line events go to line-assignment
' processing. The hardware manager is started or restarted from the current playout settings.
' Media engine events go to the shared web service host, and tile preference metrics are gathered
' from the layout manager. Several setters raise NotifyPropertyChanged only when the new value
' differs from the stored one, so assigning the same instance again sends no notification.
' LoadHardwareManager reads MediaEngine and PlayoutSettings, so both should be assigned before the
' first call.
Imports System.Collections.Concurrent
Imports NetSparkleUpdater
Imports System.Windows.Threading
Imports System.Reflection
Imports System.Windows.Interop
Imports System.Text
Imports System.Net.Http
Imports Microsoft.Win32
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.Drivers
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.HardCoreClient6
Imports GaldeLio.ATF.PowerMax


Partial Public Class Application
	Inherits System.Windows.Application
    Implements _
		System.ComponentModel.INotifyPropertyChanged, _
		IAppCallback

#Region "Constructor"


#End Region

#Region "Properties"

    ''' <summary>
    ''' Opaque string passed unchanged to the setup wizard in DoSetupWizard, together with the
    ''' product id; nothing in this class reads or alters it.
    ''' </summary>
    Private Const LIDETAILS As String = "XquspnMMpxihBoYTZ+VJXvzsp9pPozec8CMHXQCx7xg3GWsqrwnrnqHiIOsHaskEbFMndRasrouMbwP71MlcfPn+/KIG0Ymdpb48vmOczWaAnVZw53YpdVmZWhf3VV4gL3RHVNlSK1/dU/sjtacJjUmyFImbMn3oDctD7S2c4XXIb+U5GC8adDkGE4kHszozX11j1HfcxXJ0LNU8Vq7P6q/WoTR+piwA2nrAI2vL6Xq8DK0pafNIWJXMG7xvYjiqnxzXgsipkg7zdPJ2A/k2W5H4rbJlNKoTfLDmLQdAGxKGZEH/ViMUAsBDfsSYbLyN/HhvtAqY9MNtYezXLNbfDlPrxR1T548J41bvF/6mlz3xjT4VAMm1Xa+8THFZNpQ0vvPDot3GxHF22Z0TMpksBb6doiX8ZuvjLkMnMNy39ZwWM4z1uNEgPw9t9FPybN2QaiHLQwMk+fnsDuyuHfoE4mJGHeskQq4Mub8G71k3yPytyO5U0btA/3tw5NRn+9W4nwTvt6A69jCbFWcY29ej/MVwRF1dwWAOai+CcBRX7vPdG/SovF5DnH1gUGnuEIMeRNvejZ2WgCR+T6Hxp7zw0yTZ0AsXMbB4q/jlKOzDtVk9+7ENZb7557T0ZRVGhfln0QiGJ1VW7SIs1/aiF9trUKK27QbOkUAiwmT7KPja/tzt0KROLw4Uy1vlcWoymAAfMmPqJLJ9UFDsgOTaUG6nPB4hg80WgRuUwGZC+h6bWsLBl9mG5cK9fO1+bDi+L2tMHkC9Dk06tmJoOl9CywVEJ15VB5UJFzQYsVg4707cKRnkJxlnnDty4l7Y4qmi79oPRhjHYqHsd+XwYXeh8CqnS7MmYkmkq9DoiT8/5h5Ic9viWHr8yfXZo9qB8v6mD9hcqymyWLKfHFj17osDFdYkVsqBEKKExSZ2T/LhwLgGGht9CQlVm1X0b5SzKRTNiMfcxIbMc2RzuyfY0Ez7vorw7DTcp4lBUKIN3HIMEO9cpqW9nFkDU6S5OgqSB48XjJtv8xl6mYOOd9nGg1m/6ikf8kTrbFHUImDz//1Uro/3LxwSlVlgltkWQgNHrA9mZfmMLXWEA+ghx+jDUIe+fJXwew14xLtrlQ7SI/DtlBWtKVskMcZUVFNDYfsN+bEEctUhD1wDHEjcJbxqIIsRYo2OmAPudbn+otf38A7H3NhVjyAho8zHclrRF5tyvvf/mo2Q9tuYxH3jM6iTyXPbO86iHsDiEsZY5tJlydCAp3+5N3ZPWsK3QGk+QgJI/CLrw5uEVL2U8cNms7V0ozxG1xad1NlETRGxtl60M6VyTavgG0fw7TEFslNoJO8tqqJ0OzYT/3FU1fQ02aYOeJ5/rjyA3MBu5N2fDEA1yjOZm7caonzNIPVcZW8+EuqtaY7WmUmuoeYInFXVAFfPOqqQPLCcYlbx0CARks/+SvdkW5U+1K0tlGNElmNfJceZMXGbeO+QtSa3WwD5RNrVcNvFfTeV3B3ckjhTIVowfkAP2QORNr16G8tuxiQ/J+K2TSfcqW67oTK+cohh2fnyfhbpdglJp+E5IY8qJG1tlP0IL2enHiiJrJICiVaXSy2Obj0xZux6V0izmuz+j3Ilf0ngUjjaFzftdqKphLQPiIT433dFvBH6fcZVQaHQX1eZlbqcL0XS+mjjeGgWy/eFsbF5tRN0fuGAYcSc1pU9BTKPrwXORxj0XcV19WPRUrXjJ00/2YHOmHByLZpqrE8FfajHvM7KMLpyAzzKAatLzqVf1kwE4E0vtgayVOHR6mzqJUBrgW49ZKgffqXjmdNlzsbbYFzZIU1bgGul2MXUnueeR9kiWnJkSUXIRXNBLMrHGsLzQnm0xQrRDG/p4mMlliJDlSLZrh7RjTF2wdeRxD4W5XD4JVdEla3b4JbBkFabUGeHPBYqoL/Kx2EMpgLIAzFhcywC/VjQaz5xgvQuul3+/4YMMCOwmLo/iKC96mN+gRkIkpTUFElkaGIncat490IEl0HYAe6gBqhCP6NI2+/T5sCl45h3oM1ZreubiDk6YUOoYuMdwwHPWWgLAHXkC/nEEvRhcRapFTbiPCBSJU/w0kyzApOiSbaeu9Xx4L6hCvKKgssfDXDX4dsIfkK0VDfrb1piwK+dz6mJSbUBiq6voAcZeNWIju+cNsWo9RFeMpRiLpu/OhUWgfZHz2zJPm53a1QDPyrhF5Zazz/xBLfvHaZGdQuPCxU6dkQtmtj17QLvjXtQrziTzA6a5oHOaY/QlFMbYiMbGUxLJrPFULu8sX/dUuCKjwxEaPDW5eMBMaP3RqMPeD7YbRrAb7G2xXjLfMpAed2cJD1xYkNa1KtcQQsWRyyxsU8zPOYnp1PK29Bze6lB9mQBsTm3yeBVUGkXBkMLfeEJ85b2G4wUoTVX5qn4xYvBRMkXIrXgSOUNlox3nB0nAqdXjDfK4ENh3TCLyNLZmz5eYqPiATwMCtaOPAoZdolQqVD7Rb7Uw+a8nCMOcBhCAnNPHwqDHnm1fgA5O93SsJqyzf/XL3t6Ci2dUyY+mDEAkgtBkdQSvzwZ+qTNoLG6uC//JaExXPYEyW4tlkgb1ACTXJ0oCYYIRxXnO4dAmx8jf+LzDMXPeRSiJfbhS33h/ZYXNtVhD2ABaxtxje7apyXl5iBhDmKqPZq8ap6IxXxIP8sjxtA6z3MMzYOn3ZsNAh8jA1W3BaTpbqqlxTd0Bsm00eZClwpoP5butsXsRf3fZ7AmB5QsQR/achRyDTIY51Yf4zs5hxgLU5wzYPJg40DLlTzCIdRdrjLTCw8DmBx3hdz0JFnGWgi5Z9Jd62Llj1XnMyleD8Zk5TaxgpUrbwqDr2MwC16FPOfSzi8OVyaH2980+cNf2CHPrz42zSqXhHkZddFlzr1Un4PbcKv6R3BZm52a+BDyu3qiUbYW/AdigMFI0GQ/cezokss3VqyreHGEvkiweVQWLVfPBXvAAdBzb4rLXoTyR2LsK/XNGXNgEA6yOj/R/fXdJvN0RPgo4MWD3QQv06p67NvoZO27ZogENEjdmuVee4NssmeYsD8uPjNKTOBA//udppQmCg8QuiUjcY68uyctcvZE8XyE4BpYgpn88EwFQg4WxiQHEVpTAPsAmPH1SHjxnfaT8/SkXPcHvbuFaUWGpMrLZys1CdHFh4/oJrFkKu64LdI3hgolWJnNvijb2DIZAf+QQsGbQWsOeGWIlj8aIi8RkSCMEsB8O3CVLpegRB4cdJCq77HSD19RNTkIHvMT1zp5+hFTJ/J6e4xyRiS8DVHLmgPssfsQ6C2fn+V8VWRFtfBhloBlfpPuxFMQFu/JpUVCSJ4wGLtHbCiE6T8kEsqzRRLgkK+FeDkWnYp9Bk4/RrPLP2GZYoLmG0WAAnm1Fo9aFcwbaCpdloIE+4Ww4EdqX6ZuP3UMP5Ka6MWcOR8XXTJVbn3QncJdZqCq4STKKT0bVxo6QLetw7esZSoytfvk5RZtHkNxU5U+ncDwWcPoivFJnQYIK5XhXYrU/EAlLkdiAibRYln3627X1pwhBEE2/agoIrt1zjb+8GG72eO3L9LMQpq9Sjmx2tyN/d+N00IvtVi4ienkBtNMSncO4osEl6sGbHWJmLOyiwPOeXO/eK44PU+GLXGpeVyokBT9QIouM/WS9iHCBvHIm0i00wDA5jAu3+0lsFlX+ZwSEA4VJLXI9La+2eCP3emnmABvg+jJUHHt8xyAB6ZYwVhD4NnKuiFcCKpvs/cDILnvmGTew5jP22+lgeY5LtQER4Ds53BV7y+m1wOqTOSj2A/Eq3JLDtQNTsrgYwmTkyxX6uBG8jzCz8t5X4HUielMpA=="


    ''' <summary>
    ''' Declared WithEvents so the Handles clause below follows whatever instance is assigned here,
    ''' and replacing the instance moves the handler to the new subscriber.
    ''' </summary>
    Public WithEvents EventSubscriber As EventSubscriber
    ''' <summary>
    ''' Only notifications whose source is the segue editor are acted on; any other source falls
    ''' through the Select with no effect.
    ''' </summary>
    Private Sub EventSubscriber_OnNextEvent(sender As EventSubscriber, e As EventSubscriber.OnNextEventEventArgs) Handles EventSubscriber.OnNextEvent
        Select Case e.Notification.Source

            Case EventNotificationStructure.SourceEnum.SegueEditor
                ' TryCast with ?. gives Nothing when the message is not a segue status message,
                ' and no Case matches Nothing, so such messages change no lines.
                Select Case TryCast(e.Notification.Message, GaldeLio.MyriadPlayoutCore6.UI.SegueStatusChangeNotificationMessage)?.Status
                    ' Playing: the Playing and Fault lines pulse while DoneComplete and Reserved
                    ' go off. Each branch sets all four lines with the same one-second span and
                    ' tag, so the line set reflects only the newest status.
                    Case GaldeLio.MyriadPlayoutCore6.UI.SegueEditor.StatusEnum.Playing
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.Playing, HardwareLineStateEnum.Pulse, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.DoneComplete, HardwareLineStateEnum.Off, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.Reserved, HardwareLineStateEnum.Off, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.Fault, HardwareLineStateEnum.Pulse, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")

                    ' Cued: DoneComplete and Fault pulse, Playing and Reserved go off.
                    Case GaldeLio.MyriadPlayoutCore6.UI.SegueEditor.StatusEnum.Cued
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.Playing, HardwareLineStateEnum.Off, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.DoneComplete, HardwareLineStateEnum.Pulse, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.Reserved, HardwareLineStateEnum.Off, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.Fault, HardwareLineStateEnum.Pulse, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")

                    ' Stopped: only Reserved pulses. A status not listed here leaves every line as
                    ' the previous branch set it.
                    Case GaldeLio.MyriadPlayoutCore6.UI.SegueEditor.StatusEnum.None        'Stopped
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.Playing, HardwareLineStateEnum.Off, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.DoneComplete, HardwareLineStateEnum.Off, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.Reserved, HardwareLineStateEnum.Pulse, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")
                        HardwareManager.SetHardwareStatusLines(Of SegEditorStatus)(SegEditorStatus.Fault, HardwareLineStateEnum.Off, TimeSpan.FromSeconds(1), "SegueEditorStatusChange")

                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Builds a new AssemblyInfo from the executing assembly on every read rather than caching one;
    ''' DebuggerHidden keeps the debugger from stepping into the getter.
    ''' </summary>
    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property



	''' <summary>
	''' Assigned only from inside this class; bindings are told of each real change through
	''' NotifyPropertyChanged.
	''' </summary>
	Public Property PlayoutSettings As PlayoutSettings
		Get
			Return _PlayoutSettings
		End Get
		Private Set(ByVal value As PlayoutSettings)
			' Skips both the store and the notification when a stored value exists and Equals the
			' new one; the first assignment, while the field is Nothing, always stores and
			' notifies.
			If (Not (_PlayoutSettings) Is Nothing AndAlso _PlayoutSettings.Equals(value)) Then
				Return
			End If
			_PlayoutSettings = value
			NotifyPropertyChanged("PlayoutSettings")
		End Set
	End Property


#End Region

#Region "Configuration Methods"

    ''' <summary>
    ''' Hides the splash screen while the modal wizard is open and shows it again once ShowDialog
    ''' returns, so the splash and the wizard are never shown together.
    ''' </summary>
    Private Function DoSetupWizard() As Boolean
        Dim sw As New SetupWizard(False, LIDETAILS, LICENSE_PRODUCTID)
        MainSplash.MakeInvisible()
        sw.ShowDialog()
        MainSplash.MakeVisible()
        ' DialogResult is a nullable Boolean: only an explicit False returns False. True, or a
        ' window closed without setting a result (Nothing), returns True, because comparing
        ' Nothing to False does not yield True.
        Return If(sw.DialogResult = False, False, True)
    End Function

    ''' <summary>
    ''' Returns Nothing when either the station or the database is missing, so callers must handle a
    ''' missing suffix.
    ''' </summary>
    Friend Function GetPerStationFilenameSuffix(stationInfo As StationInfo) As String
        If Nothing Is stationInfo Then Return Nothing
        If Nothing Is MyriadDatabase Then Return Nothing
        ' The station id is zero-padded to three digits: database "Main" and station 7 give
        ' "Main-S007", which is then sanitised with an empty replacement string.
        Return ___BRGeneral.SanitiseFilename(String.Format("{0}-S{1}", MyriadDatabase.DatabaseDescription.DBName, stationInfo.StationId.ToString("000")), "")
    End Function

#End Region

#Region "HardCore"


	Friend Property CommandProcessor As Commands.Processor

	''' <summary>
	''' WithEvents lets LineEvent and OtherDeviceLineEvent reach the handlers below for whichever
	''' manager is currently assigned.
	''' </summary>
	Private WithEvents _HardwareManager As HardwareManager
	Friend Property HardwareManager As HardwareManager
		Get
			Return _HardwareManager
		End Get
		Set(ByVal value As HardwareManager)
			' Same guard as PlayoutSettings: an equal instance is neither stored again nor
			' announced.
			If (Not (_HardwareManager) Is Nothing AndAlso _HardwareManager.Equals(value)) Then
				Return
			End If
			_HardwareManager = value
			NotifyPropertyChanged("HardwareManager")
		End Set
	End Property


    ''' <summary>
    ''' Direct line events pass the assignment's own HasClearAction and the line index as text.
    ''' Other-device events below always pass True for the clear flag and use the event's source
    ''' reference instead. Both paths end in ProcessHwLineAssignmentEventAsync.
    ''' </summary>
    Private Sub _HardwareManager_LineEvent(sender As HardwareManager, lineAssignment As HardwareManagerBase.LineAssignment, ev As HardwareEvent) Handles _HardwareManager.LineEvent
        ProcessHwLineAssignmentEventAsync(lineAssignment.Assignment, ev.IsOn, lineAssignment.Assignment.HasClearAction, CStr(lineAssignment.Address.LineIndex))
    End Sub
    Private Sub _HardwareManager_OtherDeviceLineEvent(sender As HardwareManagerBase, e As HardwareManagerBase.OtherDeviceLineEventArgs) Handles _HardwareManager.OtherDeviceLineEvent
        ProcessHwLineAssignmentEventAsync(e.Assignment, e.IsOn, True, e.SourceReference)
    End Sub

    ''' <summary>
    ''' Can be called repeatedly to restart the hardware manager. The first call creates it; each
    ''' call stops a running instance before starting again with the current device connections and
    ''' line assignments.
    ''' </summary>
    Public Sub LoadHardwareManager()
        ___BRDebug.EnterMethod2(DebugMode.Trace, "")
        If HardwareManager Is Nothing Then
            ' MediaEngine and the notification manager are captured only when the manager is first
            ' created; later calls reuse that instance without updating them. With no database
            ' loaded, NotificationManager is Nothing.
            HardwareManager = New HardwareManager With {.MediaEngine = MediaEngine, .NotificationManager = MyriadDatabase?.NotificationManager}
        End If
        If HardwareManager.IsRunning Then
            ___BRDebug.Append("Calling StopHardwareManager", DebugMode.Trace, DebugIndent.None)
            HardwareManager.StopHardwareManager()
        End If
        With PlayoutSettings
            ___BRDebug.Append("Calling StartHardwareManager", DebugMode.Trace, DebugIndent.None)
            ' The description is the machine name, then " - name vVersion", then " (database
            ' name)" only when a database is loaded, then the settings Guid in square brackets.
            Dim instanceDescription As New System.Text.StringBuilder(Environment.MachineName)
            instanceDescription.Append(String.Format(" - {0} v{1}", My.Application.Info.AssemblyName, My.Application.Info.Version.ToString))
            If My.Application.MyriadDatabase IsNot Nothing Then instanceDescription.Append(String.Format(" ({0})", My.Application.MyriadDatabase.DatabaseDescription.DBName))

            instanceDescription.Append(String.Format(" [{0}]", My.Application.PlayoutSettings.Guid.ToString))

            ' The start call is not awaited, so this method logs success and returns before the
            ' hardware manager has finished starting.
            HardwareManager.StartHardwareManagerAsync(.HardwareDeviceConnections, .HardwareLineAssignments, instanceDescription.ToString(), CmdLineSilent)

        End With
        ___BRDebug.ExitMethod2(DebugMode.Trace, "Success")
    End Sub

#End Region

#Region "Connections"
    Friend Property SharedWebServiceHost As Connections.WebServiceHost

    Private WithEvents _MediaEngine As MyriadMediaEngineCore6.MediaEngine
    ''' <summary>
    ''' Unlike the neighbouring properties, this setter raises no PropertyChanged, so bindings are
    ''' not told when the engine is replaced.
    ''' </summary>
    Public Property MediaEngine As MyriadMediaEngineCore6.MediaEngine
        Get
            Return _MediaEngine
        End Get
        Private Set(value As MyriadMediaEngineCore6.MediaEngine)
            ' Stores the value when nothing is stored yet or when the new engine differs; an equal
            ' instance is ignored.
            If _MediaEngine Is Nothing OrElse _MediaEngine.Equals(value) = False Then
                _MediaEngine = value
            End If
        End Set
    End Property

    Public Property EngineType As MediaEngine.PlayerTypeEnum
        Get
            Return _EngineType
        End Get
        Set(value As MediaEngine.PlayerTypeEnum)
            ' Enum values compare by value, so re-assigning the current player type sends no
            ' notification.
            If _EngineType.Equals(value) = False Then
                _EngineType = value
                NotifyPropertyChanged("EngineType")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both engine handlers pass -1 as the first argument. Both require SharedWebServiceHost to be
    ''' assigned before the engine raises events, otherwise the call fails on Nothing.
    ''' </summary>
    Private Sub _MediaEngine_EngineConnectedEvent(mediaEngine As MediaEngine, engineType As MediaEngine.PlayerTypeEnum) Handles _MediaEngine.EngineConnectedEvent
        My.Application.SharedWebServiceHost.UpdateMediaEngineHostCache(-1, mediaEngine)
    End Sub
    Private Sub _MediaEngine_EngineMediaPlayersConfigurationUpdatedEvent(sender As MediaEngine, e As EventArgs) Handles _MediaEngine.EngineMediaPlayersConfigurationUpdatedEvent
        My.Application.SharedWebServiceHost.SendMediaPlayersConfigurationUpdated(-1)
    End Sub

    ''' <summary>
    ''' Hands the raising engine to WritePlayLogsToDatabaseAsync; the event arguments are not used.
    ''' </summary>
    Private Sub NewPlayLogsAvailableEvent(sender As MediaEngine, playLogsEventArgs As MediaEngine.NewPlayLogsAvailableEventArgs)
        WritePlayLogsToDatabaseAsync(sender)
    End Sub
#End Region

#Region "Favourites"
    Public Property Favourites As FavouritesModel
#End Region


#Region "Sparkle"

    ''' <summary>
    ''' Only records a metric; the cancel flag is left untouched, so the exit for the update goes
    ''' ahead.
    ''' </summary>
    Private Sub SparkleHandler_PreparingToExit(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles SparkleHandler.PreparingToExit
        AppMetrics.TrackEvent("ExitForAutomaticUpdate")
    End Sub

#End Region


#Region "Autoplayer"
    Public Property AutoPlayerViewModel As UI.AutoPlayer.AutoPlayerViewModel
        Get
            Return _AutoPlayerViewModel
        End Get
        Set(value As UI.AutoPlayer.AutoPlayerViewModel)
            ' Stores and notifies when nothing is stored yet or when the new model differs from
            ' the current one.
            If _AutoPlayerViewModel Is Nothing OrElse _AutoPlayerViewModel.Equals(value) = False Then
                _AutoPlayerViewModel = value
                NotifyPropertyChanged("AutoPlayerViewModel")
            End If
        End Set
    End Property
#End Region

#Region "View Managers"
    Friend Property MainPlayoutWindow() As MainWindow
        Get
            Return _MainPlayoutWindow
        End Get
        Private Set(ByVal value As MainWindow)
            ' Same equality guard as the other setters; assigned only from inside this class.
            If (Not (_MainPlayoutWindow) Is Nothing AndAlso _MainPlayoutWindow.Equals(value)) Then
                Return
            End If
            _MainPlayoutWindow = value
            NotifyPropertyChanged("MainPlayoutWindow")
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored list itself, so callers that add or remove windows change the shared
    ''' list.
    ''' </summary>
    Friend ReadOnly Property AllMainWindows As List(Of IMainWindowBasic)
        Get
            Return _AllMainWindows
        End Get
    End Property

#End Region

#Region "Layouts"

    Public Property LayoutManager As Layouts.LayoutManager
        Get
            Return _LayoutManager
        End Get
        Set(ByVal value As Layouts.LayoutManager)
            ' Replacing the layout manager with an equal instance sends no notification.
            If _LayoutManager Is Nothing OrElse _LayoutManager.Equals(value) = False Then
                _LayoutManager = value
                NotifyPropertyChanged("LayoutManager")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Does nothing while no layout manager is assigned. Otherwise it sends one metrics event per
    ''' tile, named from the dictionary key: key "Clock" gives "TilePreferences.Clock.Preferences".
    ''' </summary>
    Friend Sub SendTilePreferenceMetrics()

        Dim tileprefs As TilePreferencesDictionary

        If LayoutManager IsNot Nothing Then
            tileprefs = LayoutManager.GetAllCurrentTilePreferences(ActiveTiles)


            For Each tilepref As KeyValuePair(Of String, GaldeLio.MyriadPlayoutCore6.TilePreferencesBase) In tileprefs
                ' Fresh dictionaries for each tile keep one tile's string and numeric values from
                ' appearing in the next tile's event.
                Dim PreferenceMetricStr As New Dictionary(Of String, String)
                Dim PreferenceMetricNum As New Dictionary(Of String, Double)

                ' The tile's preferences object fills both dictionaries, which are then sent
                ' together with the event name.
                tilepref.Value.GetPreferenceMetrics(PreferenceMetricStr, PreferenceMetricNum)
                AppMetrics.TrackEvent("TilePreferences." & tilepref.Key & ".Preferences", PreferenceMetricStr, PreferenceMetricNum)
            Next tilepref
        End If

    End Sub


#End Region

End Class
