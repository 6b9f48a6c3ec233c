Imports System.ComponentModel
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Timers
Imports GaldeLio.Common6
Imports GaldeLio.Licensing6.Server

Namespace GaldeLio.Licensing6
    ''' <summary>
    ''' Holds the application's licence as the licence server grants it. The check is made by
    ''' GetValidLicenseAsync: with no licence granted it returns False, and the features code stays
    ''' empty. The licence details are passed to the server as they are.
    ''' </summary>
    Public Class LicenseManager
        Implements INotifyPropertyChanged

        ''' <summary>How often the background renewal asks the licence server again.</summary>
        Private Const BACKGROUND_AUTHENTICATION_INTERVAL_MS As Double = 4 * 60 * 60 * 1000

        ''' <summary>
        ''' In this class, PropertyChanged is raised only for IsEvaluationLicense and
        ''' IsSupportExpiredWarningVisible; the other licence properties change without notice.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event LicenseInstalled As EventHandler(Of LicenseInstalledEventArgs)
        ''' <summary>
        ''' Raised from the background timer when the server answers with a status other than OK;
        ''' the licence held is left as it was.
        ''' </summary>
        Public Event BackgroundReauthenticationFailed(licenseProvider As AuthenticatedLicenseProvider, e As BackgroundReauthenticationFailedEventArgs)
        ''' <summary>
        ''' Raised after each background check while the held evaluation run's end has passed, so it
        ''' repeats every interval until the licence changes.
        ''' </summary>
        Public Event EvaluationLicenseRunExpired(sender As LicenseManager, e As EvaluationLicenseRunExpiredParams)
        ''' <summary>
        ''' Raised after each background check whenever the held licence has an expiry date;
        ''' TimeLeft goes negative once that date has passed.
        ''' </summary>
        Public Event LicenseExpiryPeriodicUpdate(sender As Object, e As LicenseExpiryPeriodicUpdateEventArgs)

        Public Class EvaluationLicenseRunExpiredParams
            Inherits EventArgs
            Public Property ExpiryDateUtc As Date
        End Class

        Public Class LicenseExpiryPeriodicUpdateEventArgs
            Inherits EventArgs
            Public Property LicenseType As LicenseTypeEnum
            Public Property TimeLeft As TimeSpan
        End Class

        ''' <summary>
        ''' The provider holds the licence details and product name for every request this manager
        ''' sends.
        ''' </summary>
        Private ReadOnly _Provider As AuthenticatedLicenseProvider
        Private ReadOnly _AllowEvaluation As Boolean
        Private ReadOnly _AllowSiteLicense As Boolean
        ''' <summary>
        ''' The product id and assembly name are remembered from GetValidLicenseAsync and reused by
        ''' InstallLicenseKeyAsync and the background check, so that call has to come first; before
        ''' it, they send zero and Nothing.
        ''' </summary>
        Private _ProductId As Integer
        Private _AssemblyName As String
        ''' <summary>
        ''' WithEvents lets the Handles clause attach the Elapsed handler whenever a timer is
        ''' assigned here, and detach it when the field is set to Nothing.
        ''' </summary>
        Private WithEvents _BackgroundTimer As Timer

        Public Sub New(licenseDetails As String, legacyProductName As String, allowEvaluation As Boolean, allowSiteLicense As Boolean)
            _Provider = New AuthenticatedLicenseProvider(licenseDetails, legacyProductName)
            _AllowEvaluation = allowEvaluation
            _AllowSiteLicense = allowSiteLicense
        End Sub

        Public Property RequestFeaturesDelegate As EventHandler(Of RequestFeaturesEventArgs)
        Private _SuppressSupportExpiredWarningUntilUtc As Date?
        Public Property SuppressSupportExpiredWarningUntilUtc As Date?
            Get
                Return _SuppressSupportExpiredWarningUntilUtc
            End Get
            Set(value As Date?)
                _SuppressSupportExpiredWarningUntilUtc = value
                ' IsSupportExpiredWarningVisible is computed from this value, so bindings are told
                ' that it changed.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSupportExpiredWarningVisible)))
            End Set
        End Property
        ''' <summary>Version, database and station of the running application, sent with each request.</summary>
        Public Property SharedLicenseApplicationData As String = ""

        ''' <summary>
        ''' These are read-only from outside; ApplyResponse writes their backing fields when a
        ''' licence is granted, and until then they keep these defaults.
        ''' </summary>
        Public ReadOnly Property FeaturesCode As String = ""
        Public ReadOnly Property LicenseType As LicenseTypeEnum = LicenseTypeEnum.NoSuitableLicense
        Public ReadOnly Property LicenseName As String = ""
        Public ReadOnly Property PSQUID As String = ""
        Public ReadOnly Property ExpiryDateUtc As Date?
        Public ReadOnly Property EvaluationFreeRunDays As Integer
        Public ReadOnly Property EvaluationThisRunExpiryDateUtc As Date?

        ''' <summary>
        ''' These three flags are derived from the licence type; NoSuitableLicense makes all of them
        ''' False.
        ''' </summary>
        Public ReadOnly Property IsEvaluationLicense As Boolean
            Get
                Return _LicenseType = LicenseTypeEnum.EvaluationLicense
            End Get
        End Property

        Public ReadOnly Property IsSiteLicense As Boolean
            Get
                Return _LicenseType = LicenseTypeEnum.SiteLicense
            End Get
        End Property

        Public ReadOnly Property HasAuthenticatedLicense As Boolean
            Get
                Return _LicenseType = LicenseTypeEnum.AuthenticatedLicense
            End Get
        End Property

        ''' <summary>
        ''' Asks the licence server for this product's licence. Returns False when none is granted;
        ''' unless silent, the server's answer is then shown.
        ''' </summary>
        Public Async Function GetValidLicenseAsync(productId As Integer, assemblyName As String, renew As Boolean, silent As Boolean) As Task(Of Boolean)
            _ProductId = productId
            _AssemblyName = assemblyName
            ' Sends no licence key, unlike InstallLicenseKeyAsync.
            Dim response = Await _Provider.AuthenticateAsync(productId, assemblyName, Nothing, SharedLicenseApplicationData)
            If Not ApplyResponse(response) Then
                ' The server's answer text goes to ReportError together with silent, which decides
                ' whether it is shown.
                ReportError(response.Content, Nothing, silent)
                Return False
            End If
            Return True
        End Function

        ''' <summary>Sends a licence key to the licence server; a granted key replaces the licence held.</summary>
        Public Async Function InstallLicenseKeyAsync(licenseKey As String) As Task(Of Boolean)
            Dim response = Await _Provider.AuthenticateAsync(_ProductId, _AssemblyName, licenseKey, SharedLicenseApplicationData)
            If Not ApplyResponse(response) Then Return False
            ' Raised only after the granted licence is applied, so handlers read the new features
            ' code and type.
            RaiseEvent LicenseInstalled(Me, New LicenseInstalledEventArgs(_FeaturesCode))
            Return True
        End Function

        ''' <summary>Shows the window in which a licence key is entered and installed.</summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Sub ShowLicensingWindow(owner As Object)
            ' An owner that is not a WPF Window gives the dialog no owner rather than failing.
            Dim window As New LicensingWindow(Me) With {.Owner = TryCast(owner, System.Windows.Window)}
            window.ShowDialog()
        End Sub

        Public Sub StartBackgroundAuthentication()
            If _BackgroundTimer Is Nothing Then
                ' Created once and then reused: 4 × 60 × 60 × 1000 = 14,400,000 ms, so with
                ' AutoReset it fires every four hours. The first check comes one interval after
                ' starting, not at once.
                _BackgroundTimer = New Timer(BACKGROUND_AUTHENTICATION_INTERVAL_MS) With {.AutoReset = True}
            End If
            _BackgroundTimer.Start()
        End Sub

        Public Function ShutdownLicensingAsync() As Task
            ' Disposing and clearing the timer means a later StartBackgroundAuthentication builds
            ' a fresh one.
            If _BackgroundTimer IsNot Nothing Then
                _BackgroundTimer.Stop()
                _BackgroundTimer.Dispose()
                _BackgroundTimer = Nothing
            End If
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the events raised here
        ''' reach their handlers off the UI thread.
        ''' </summary>
        Private Async Sub _BackgroundTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _BackgroundTimer.Elapsed
            Dim response = Await _Provider.AuthenticateAsync(_ProductId, _AssemblyName, Nothing, SharedLicenseApplicationData)
            ' A failed renewal keeps the licence already held. Only an OK answer goes on to
            ' ApplyResponse, whose own refusals (an evaluation or site licence that is not
            ' allowed) are not reported.
            If response.StatusCode <> HttpStatusCode.OK Then
                RaiseEvent BackgroundReauthenticationFailed(_Provider, New BackgroundReauthenticationFailedEventArgs With {
                    .TokenSuccess = False, .TokenStatus = response.StatusCode, .TokenContent = response.Content})
            Else
                ApplyResponse(response)
            End If
            ' Checked after the renewal, so the run end comes from the latest granted answer.
            If IsEvaluationLicense AndAlso _EvaluationThisRunExpiryDateUtc IsNot Nothing AndAlso _EvaluationThisRunExpiryDateUtc.Value <= Date.UtcNow Then
                RaiseEvent EvaluationLicenseRunExpired(Me, New EvaluationLicenseRunExpiredParams With {.ExpiryDateUtc = _EvaluationThisRunExpiryDateUtc.Value})
            End If
            If _ExpiryDateUtc IsNot Nothing Then
                ' For example, an expiry two hours ahead gives a TimeLeft of two hours, and one
                ' day past it gives minus one day.
                RaiseEvent LicenseExpiryPeriodicUpdate(Me, New LicenseExpiryPeriodicUpdateEventArgs With {
                    .LicenseType = _LicenseType, .TimeLeft = _ExpiryDateUtc.Value - Date.UtcNow})
            End If
        End Sub

        ''' <summary>
        ''' Takes the licence from the server's answer. A refusal, or an evaluation or site licence
        ''' this application does not allow, returns False and leaves the licence held as it was.
        ''' </summary>
        Private Function ApplyResponse(response As LicenseServerResponse) As Boolean
            ' A grant needs an OK answer plus permission for its kind. For example, an evaluation
            ' licence with allowEvaluation False is refused even though the server said OK.
            Dim granted = response IsNot Nothing AndAlso response.StatusCode = HttpStatusCode.OK AndAlso
                (_AllowEvaluation OrElse Not response.IsEvaluationLicense) AndAlso (_AllowSiteLicense OrElse Not response.IsSiteLicense)
            If granted Then
                ' Evaluation is tested before site, so an answer flagged as both counts as an
                ' evaluation licence.
                _LicenseType = If(response.IsEvaluationLicense, LicenseTypeEnum.EvaluationLicense, If(response.IsSiteLicense, LicenseTypeEnum.SiteLicense, LicenseTypeEnum.AuthenticatedLicense))
                ' FeaturesCode stays an empty string even when the server sends none.
                _FeaturesCode = If(response.FeaturesCode, "")
                _LicenseName = response.LicenseName
                _PSQUID = response.PSQUID
                _ExpiryDateUtc = response.ExpiryDateUtc
                _EvaluationFreeRunDays = response.EvaluationFreeRunDays
                _EvaluationThisRunExpiryDateUtc = response.EvaluationThisRunExpiryDateUtc
            End If
            ' Raised whether or not the licence was granted.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsEvaluationLicense)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSupportExpiredWarningVisible)))
            Return granted
        End Function
    End Class
End Namespace
