' Part of the WPF application class: it turns a license features code into readable license-type
' and feature text, copies a suppressed support-warning time back into playout settings when a
' license is installed, and cues media items on request. The features text is built by reading the
' code's first letter and its comma-separated key=value parts. A nested feature-flag class raises
' change notification only for log enablement. A nested registry configuration sends the
' auto-update settings to a shared HKCU key. QuickCueMediaItemAsync fills in any missing engine,
' database and station before passing the cue to the shared playout code.
Option Explicit On
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadPlayoutCore6.UI
Imports NetSparkleUpdater.AssemblyAccessors
Imports NetSparkleUpdater.Configurations
Imports NetSparkleUpdater.Interfaces
Imports System.Windows
Imports GaldeLio.Localisation

Partial Public Class Application
    Inherits System.Windows.Application
    Implements IAppCallback, INotifyPropertyChanged

    Private WithEvents _LicenseManager As Licensing6.LicenseManager
    Friend ReadOnly Property LicenseManager As Licensing6.LicenseManager
        Get
            Return _LicenseManager
        End Get
    End Property

    ''' <summary>
    ''' Fills in LicenseTypeInfo and Features on the event args. For example, "F,qcount=3,scount=2"
    ''' gives QCount 3 and SCount 2, so the playback text is the station prefix for 3, then ", ",
    ''' then the split text for 2, then ")". A bare "F" keeps QCount 1 and SCount 0, so the playback
    ''' text stays empty.
    ''' </summary>
    Private Sub RequestFeaturesCodeFeaturesHandler(ByVal sender As Object, ByVal e As RequestFeaturesEventArgs)
        With e
            ' A Nothing code becomes empty, so Left returns "" and both Select blocks take Case
            ' Else.
            Dim featuresCode = If(.FeaturesCode, "")
            Dim licenseTypeInfo As String = ""
            Select Case Left(featuresCode, 1)
                Case "F"
                    licenseTypeInfo = DatabaseResources.MyriadPlayoutFullLicenseText
                Case "A"
                    licenseTypeInfo = DatabaseResources.MyriadPlayoutAdminLicenseText
                Case "L"
                    licenseTypeInfo = DatabaseResources.MyriadPlayoutLiteLicenseText
                Case "S"
                    licenseTypeInfo = DatabaseResources.MyriadScheduleLicenseText
                Case Else
                    ' For a non-evaluation license with an unknown letter, licenseTypeInfo stays
                    ' empty.
                    If .LicenseType = LicenseTypeEnum.EvaluationLicense Then
                        licenseTypeInfo = DatabaseResources.MyriadPlayoutFullEvaluationLicenseText
                    End If
            End Select

            .LicenseTypeInfo = licenseTypeInfo
            Select Case Left(featuresCode, 1)
                Case "F"
                    Dim QCount = 1
                    Dim SCount = 0
                    ' The leading letter segment matches neither prefix, and the keys are matched
                    ' without regard to case. If a key repeats, the later value overwrites the
                    ' earlier one.
                    For Each kvp In featuresCode.Split(","c)
                        If kvp.StartsWith("qcount=", StringComparison.InvariantCultureIgnoreCase) Then
                            ' Integer.TryParse sets the count to 0 when the text after "qcount="
                            ' (7 characters) is not a number, not back to its default.
                            Integer.TryParse(kvp.Substring(7), QCount)
                        ElseIf kvp.StartsWith("scount=", StringComparison.InvariantCultureIgnoreCase) Then
                            Integer.TryParse(kvp.Substring(7), SCount)
                        End If
                    Next

                    Dim PlaybackText = ""
                    ' The playback suffix appears only for more than one station or at least one
                    ' split.
                    If QCount > 1 Or SCount > 0 Then
                        PlaybackText &= String.Format(DatabaseResources.ValueStationPlaybackPrefixText, QCount)
                        If SCount > 0 Then
                            PlaybackText &= ", " & String.Format(DatabaseResources.ValueSplitPlaybackText, SCount)
                        End If
                        PlaybackText &= ")"
                    End If
                    .Features = String.Format(DatabaseResources.LogEditingPlayback0OnAirControlSegueEditorSmartinfoText, PlaybackText)

                Case "A"
                    .Features = DatabaseResources.LogEditingNoPlaybackSegueEditorSmartinfoText

                Case "L"
                    .Features = DatabaseResources.SmartinfoDoesNotIncludeLogEditingOrPlaybackText

                Case "S"
                    .Features = DatabaseResources.MyriadScheduleApplicationOnlyCannotUseMyriadPlayoutText

                Case Else
                    If .LicenseType = LicenseTypeEnum.EvaluationLicense Then
                        .Features = String.format(DatabaseResources.EvaluationLicense0EvaluationFeaturesEnabledText, vbCrLf)
                    Else
                        .Features = String.format(DatabaseResources.NoLicenseFound0AllLicensedFeaturesDisabledText, vbCrLf)
                    End If
            End Select

            ' Add extra features descriptions
            If featuresCode.IndexOf(",AP", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                ' This is added for any license letter, including the Case Else texts. Any segment
                ' beginning ",AP" matches.
                .Features &= vbCrLf & DatabaseResources.AutoplayerFeaturesEnabledText
            End If
        End With
    End Sub

    Private Sub _LicenseManager_LicenseInstalled(ByVal sender As Object, ByVal e As LicenseInstalledEventArgs) Handles _LicenseManager.LicenseInstalled
        ' Needed because the field can be Nothing when the event fires.
        If _LicenseManager Is Nothing Then Return

        ' Copy suppressed warning time back to player settings
        PlayoutSettingsCore.SuppressSupportExpiredWarningUntilUtc = _LicenseManager.SuppressSupportExpiredWarningUntilUtc
    End Sub

    Private Sub ClearMainWindow()
        Try
            ' Any exception from clearing the main window is swallowed.
            MainWindow = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CloseMainWindow()
        ' MainWindow must still be set, so calling this after ClearMainWindow fails.
        MainWindow.Close()
    End Sub

#Region " Allowed features class "

    ''' <summary>
    ''' Only LogEnabled raises PropertyChanged. Changes to the other properties reach bound views
    ''' only if NotifyPropertyChanged is called for them.
    ''' </summary>
    Public Class AllowedFeaturesClass
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' This nested enum is a separate type from the LicenseTypeEnum compared in the features
        ''' handler above.
        ''' </summary>
        Public Enum LicenseTypeEnum
            Unknown
            Unlicensed
            Lite
            Admin
            Full
        End Enum

        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Property LicenseType As LicenseTypeEnum = LicenseTypeEnum.Unknown
        Public Property LicenseFreeMode As Boolean = False
        Public Property Security As Boolean = True

        Dim _LogEnabled As Boolean = True
        Public Property LogEnabled As Boolean
            Get
                Return _LogEnabled
            End Get
            Set(value As Boolean)
                ' Setting an unchanged value raises no notification.
                If _LogEnabled.Equals(value) Then Return
                _LogEnabled = value
                NotifyPropertyChanged("LogEnabled")
            End Set
        End Property

        Public Property AutoPlayer As Boolean = False
        Public Property OnAirControl As Boolean = True
        Public Property LogPlayout As Boolean = True
        Public Property SegueEditor As Boolean = True
        Public Property LocalMediaCache As Boolean = True
        Public Property SmartInfo As Boolean = True
        Public Property MaximumNumberQae As Integer = 2
        Public Property MaximumNumberSplits As Integer = 2

    End Class

#End Region

#Region " Sparkle classes "

    ''' <summary>
    ''' This directs net sparkle to the MyriadPlayout key otherwise we end up with a tangle of keys which can't be deleted when the uninstaller is run!
    ''' </summary>
    ''' <remarks></remarks>
    Private Class SparkleBRRegistryConfiguration
        Inherits RegistryConfiguration

        Public Sub New(ByVal referenceAssembly As String)
            ' Base-class settings are read through a reflection accessor on the given assembly.
            MyBase.New(New AssemblyReflectionAccessor(referenceAssembly))
        End Sub

        Public Overrides Function BuildRegistryPath() As String
            Return PlayoutSettingsCore.SharedHkcuRegistryKey & "\AutoUpdate"
        End Function
    End Class

#End Region

    ''' <summary>
    ''' Returns 0 when nothing is selected or the cue yields nothing, -1 for Floor content, and
    ''' otherwise the cued item's Reference.
    ''' </summary>
    Public Async Function QuickCueMediaItemAsync(sender As Object, params As QuickPlayParams, silentMode As Boolean) As Task(Of Integer) Implements IAppCallback.QuickCueMediaItemAsync
        If params.Item Is Nothing Then Return 0 'Nothing selected

        If params.Item.ContentType = MediaContentTypesEnum.Floor Then
            ' Floor items are not cued. This await only gives the async function an await on this
            ' path.
            Await Task.CompletedTask
            Return -1

        Else
            With params
                ' Only missing values are filled in, so caller-supplied values win. The caller's
                ' params object is changed in place.
                If .MediaEngine Is Nothing Then .MediaEngine = _MediaEngine
                If .MyriadDatabase Is Nothing Then .MyriadDatabase = MyriadDatabase
                If Not .StationId.HasValue Then
                    '--Assign a station ID so that the media is appropriately cued for play on that station
                    Dim viewTile = TryCast(sender, IViewTileStation)
                    If viewTile IsNot Nothing Then
                        ' A station tile that sent the request fixes the station, floored with 0
                        ' through Max.
                        .StationId = Max(viewTile.StationId, 0)
                    Else
                        ' When the sender is not a station tile, the first active station is used
                        ' instead.
                        .StationId = Max(GetFirstActiveStationId(), 0)
                    End If
                End If
            End With

            Dim mp = Await PlayoutCoreShared.QuickCueMediaItemAsync(params, silentMode)
            ' A failed cue is reported the same way as an empty selection.
            If mp Is Nothing Then Return 0
            Return mp.Reference
        End If
    End Function

End Class
