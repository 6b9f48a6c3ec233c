' Drives the part of the setup wizard window that lists candidate data drives, fetches station
' details from the GarnoBex service by API key (falling back to a login browser window), reads the
' license and reads the Station Enabler from the Myriad database to set the scheduling mode.
' GetStationInfoAsync serves both the API key path and the post-login path.
' ReadStationEnablerAsync reads HasLicense and IsEvaluationLicense, which ReadLicenseAsync sets,
' so its mode choice depends on the license having been read first.
Option Strict On
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadPlayout6.My.Resources
Imports GaldeLio.MyriadDatabaseCore6.Stations
Imports GaldeLio.MyriadDatabaseCore6.UI

Partial Class SetupWizard
    Inherits Window


    Partial Class DriveInformation
        ''' <summary>
        ''' Drive this entry describes; ToString returns an empty string while it is Nothing.
        ''' </summary>
        Private _DriveInfo As IO.DriveInfo
        ''' <summary>
        ''' Gets or sets the drive info.
        ''' </summary>
        ''' <value>
        ''' The drive info.
        ''' </value>
        Public Property DriveInfo As IO.DriveInfo
            Get
                Return Me._DriveInfo
            End Get
            Set(ByVal value As IO.DriveInfo)
                Me._DriveInfo = value
            End Set
        End Property

        ''' <summary>
        ''' When set, ToString appends a bracketed "largest drive" marker to the display text.
        ''' </summary>
        Private _IsLargest As Boolean
        ''' <summary>
        ''' Gets or sets a value indicating whether this instance is the largest drive.
        ''' </summary>
        ''' <value>
        '''   <c>true</c> if this instance is the largest; otherwise, <c>false</c>.
        ''' </value>
        Public Property IsLargest As Boolean
            Get
                Return Me._IsLargest
            End Get
            Set(ByVal value As Boolean)
                Me._IsLargest = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the display line from the drive root joined with Myriad\Data plus its total size
        ''' in GB. For example, a D:\ drive of 536870912000 bytes gives "D:\Myriad\Data" and a size
        ''' of 536870912000 / 1073741824 = "500.00".
        ''' </summary>
        Public Overrides Function ToString() As String
            If Me.DriveInfo Is Nothing Then Return ""

            Dim lSize As Long = 0

            ' TotalSize throws for a drive that is not ready, such as an empty removable drive;
            ' the error is swallowed so the line still shows, with a size of 0.00.
            Try
                lSize = Me.DriveInfo.TotalSize
            Catch ex As Exception

            End Try

            ' 1073741824 is 2^30 bytes, so the size is shown in binary gigabytes to two decimals.
            Dim lRetVal = IO.Path.Combine(Me.DriveInfo.Name, "Myriad", "Data") & " " & String.Format(SetupWizardResources.ValueGbTotalSizeText, Format(lSize / 1073741824, "0.00"))

            If Me.IsLargest Then
                lRetVal = lRetVal & " " & SetupWizardResources.LargestDriveWithBracketsText
            End If

            Return lRetVal
        End Function

    End Class


    ''' <summary>
    ''' Returns True only when the service returns a result with no failure message, after copying
    ''' its name, call sign, tagline and logo into the wizard; returns False on a Nothing result or
    ''' a reported failure.
    ''' </summary>
    Private Async Function GetStationInfoAsync() As Task(Of Boolean)

        Dim lGaldeLio As ObjectResult(Of GarnoBex.BRStationInformation) = Await GarnoBex.ReadStationInformationAsync(Me.BRAPIKey)

        If lGaldeLio Is Nothing Then Return False

        ' VB string comparison treats Nothing as empty, so either a Nothing or an empty message
        ' counts as success.
        If lGaldeLio.FailOrExceptionMessage > "" Then
            ReportError(Me, SetupWizardResources.ReadingStationInfoFromGaldeLioErrorText, lGaldeLio.FailOrExceptionMessage, False)
            Return False
        End If

        Me.StationDatabaseName = lGaldeLio.Result.StationName
        Me.StationCallSign = lGaldeLio.Result.Callsign
        Me.StationTagLine = lGaldeLio.Result.Tagline
        Me.StationLogoUri = lGaldeLio.Result.LogoURL

        Return True

    End Function

    Private Async Sub DownloadStationInfo()

        ' Answering No skips the key prompt and goes straight to the login window.
        If System.Windows.MessageBox.Show(SetupWizardResources.DoYouKnowTheGarnoBexAPIKeyForThisStationQuestionText, GetApplicationTitle(), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Dim lAPIkey = Me.BRAPIKey
            If Not GoodInputbox.Show(SetupWizardResources.BRAPIKeyQuestionText, lAPIkey, Nothing, "Information Request", Nothing) Then
                Exit Sub
            End If

            Dim lNew As Guid

            ' The key must parse as a GUID; an invalid key ends the method without offering the
            ' login window.
            If Not Guid.TryParse(lAPIkey, lNew) Then
                MessageBox.Show(InternetResources.InvalidApiKeyText, GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            End If

            ' Stored only after it has passed the GUID check.
            Me.BRAPIKey = lAPIkey

            ' A successful read ends here; a failed read falls through to the login window.
            If Await Me.GetStationInfoAsync Then
                Exit Sub
            End If
        End If

        'If we get here, the station info could not be read.
        'We need to ask the user to log in

        Dim lWebBrowserWindowParams As New GaldeLio.MyriadDatabaseCore6.UI.WebBrowserWindowParams

        ' Fixed 670x470 window centred over the wizard, with scripts, popups and OK/Cancel buttons
        ' turned off.
        With lWebBrowserWindowParams
            .IsInPrivateModeEnabled = False
            .BrowserTempFolder = System.IO.Path.GetTempPath()
            .WindowSize = New Size(670, 470)
            .CanResize = False
            .CentreOverElement = Me
            .AllowScripts = False
            .AllowPopups = False
            .ShowOkCancelButtons = False
            .ShowHeader = True
            .HeaderText = SetupWizardResources.ConnectingToGarnoBexEllipsisText
            .WindowText = SetupWizardResources.LoginToGarnoBexText
        End With

        Dim lWebBrowserWindow = New GaldeLio.MyriadDatabaseCore6.UI.WebBrowserWindow(lWebBrowserWindowParams) With {
                    .Owner = Me
                }
        Dim lLoggedIn As Boolean
        AddHandler lWebBrowserWindow.OnCoreWebView2InitializationCompleted, AddressOf WebBrowserWindow._OnCoreWebView2InitializationCompleted
        AddHandler lWebBrowserWindow.OnCoreWebView2InitializationFailed, AddressOf WebBrowserWindow._OnCoreWebView2InitializationFailed
        ' The navigation handlers only print the URI to debug output and never set CancelRequest.
        AddHandler lWebBrowserWindow.OnNavigating, Sub(NewUri As Uri, ByRef CancelRequest As Boolean)
                                                       Debug.Print("NewUri: " & NewUri?.ToString())
                                                   End Sub
        AddHandler lWebBrowserWindow.OnNavigated, Sub(NewUri As Uri)
                                                      Debug.Print("NewUri: " & NewUri?.ToString())
                                                  End Sub

        ' Modal, so the code below runs only after the browser window closes.
        lWebBrowserWindow.ShowDialog()

        If lLoggedIn Then
            Await Me.GetStationInfoAsync()
        End If

    End Sub

    ''' <summary>
    ''' Async Sub so the Click event can await the install without blocking the UI thread.
    ''' </summary>
    Private Async Sub ManageStationEnablerButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ManageStationEnablerButton.Click
        Await Me.InstallStationEnablerCodeAsync()
    End Sub

    Private Async Function ReadLicenseAsync() As Task

        ' The product string "MyriadPlayout5" is passed as it stands.
        Dim lLicenseManager = New Licensing6.LicenseManager(Me._LicenseParams, "MyriadPlayout5", True, True)

        Await lLicenseManager.GetValidLicenseAsync(Me._LicenseAppId, My.Application.Info.AssemblyName, False, True)

        ' A site license counts as licensed even when it is not an authenticated license.
        Me.HasLicense = lLicenseManager.HasAuthenticatedLicense OrElse lLicenseManager.IsSiteLicense
        Me.IsEvaluationLicense = lLicenseManager.IsEvaluationLicense
        Me.LicenseManager = lLicenseManager

    End Function

    Private Async Function ReadStationEnablerAsync() As Task

        ' Opens the database on first use; if that fails the user is warned and every mode flag
        ' stays as it was.
        If Me._MyriadDatabase Is Nothing Then
            If Not Await Me.OpenMyriadDatabaseAsync Then
                MessageBox.Show("The Myriad database could not be opened to read the Station Enabler", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Function
            End If
        End If

        Me.StationEnablerCodeInfo = Await Me._MyriadDatabase.ReadStationEnablerCodeAsync(0, True, False, False)

        ' Licensed: pro mode only when an enabler exists with SchedulePlus. Unlicensed: the
        ' enabler's SchedulePlus when present, else the evaluation flag, so an evaluation with no
        ' enabler gets pro mode.
        If Me.HasLicense Then
            Me.IsScheduleProMode = Me.StationEnablerCodeInfo IsNot Nothing AndAlso Me.StationEnablerCodeInfo.SchedulePlus
        Else
            If Me.StationEnablerCodeInfo IsNot Nothing Then Me.IsScheduleProMode = Me.StationEnablerCodeInfo.SchedulePlus Else Me.IsScheduleProMode = Me.IsEvaluationLicense
        End If

        If Me.StationEnablerCodeInfo Is Nothing Then Exit Function

        ' When only one database mode is available it is forced: third party only sets
        ' ScheduleWithThirdParty, Myriad only or neither sets ScheduleWithMyriadPlayout. When both
        ' are available the user's choice is left alone.
        If Not Me.StationEnablerCodeInfo.MyriadDatabaseModeMyriadAvailable OrElse Not Me.StationEnablerCodeInfo.MyriadDatabaseModeThirdPartyAvailable Then
            If Me.StationEnablerCodeInfo.MyriadDatabaseModeThirdPartyAvailable Then
                Me.ScheduleWithThirdParty = True
            Else
                Me.ScheduleWithMyriadPlayout = True
            End If
        End If

        ' Keeps the database station name in line with the enabler, writing only when the two
        ' differ; a missing or empty enabler name skips this.
        If Me.StationEnablerCodeInfo?.StationName > "" AndAlso Me._MyriadDatabase IsNot Nothing Then
            Dim lStationInfo = Await Me._MyriadDatabase.ReadStationInfoAsync(0, True)
            If lStationInfo IsNot Nothing Then
                If lStationInfo.StationName <> Me.StationEnablerCodeInfo.StationName Then
                    lStationInfo.StationName = Me.StationEnablerCodeInfo.StationName
                    Me._MyriadDatabase.WriteStationInfo(lStationInfo)
                End If
            End If
        End If
    End Function

End Class
