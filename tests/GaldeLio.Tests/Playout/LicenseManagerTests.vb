Imports GaldeLio.Licensing6

Public Class LicenseManagerTests

    ''' <summary>
    ''' The start asks for the licence as below and ends as Unlicensed when the answer is False
    ''' (ApplicationEngineShared.4.vb); the licence server refuses, so no feature is granted.
    ''' </summary>
    <Fact>
    Public Async Function RefusedLicenceFailsTheCheckAndGrantsNoFeatures() As Task
        Dim manager As New LicenseManager("licence details", "MyriadPlayout5", True, True) With {
            .RequestFeaturesDelegate = Sub(sender, e) e.Features = e.FeaturesCode}
        Dim propertyChanges As New List(Of String)
        AddHandler manager.PropertyChanged, Sub(sender, e) propertyChanges.Add(e.PropertyName)

        Assert.False(Await manager.GetValidLicenseAsync(10105, "GaldeLioMyriadPlayout6", False, True))

        Assert.Equal("", manager.FeaturesCode)
        Assert.Equal(LicenseTypeEnum.NoSuitableLicense, manager.LicenseType)
        Assert.False(manager.HasAuthenticatedLicense OrElse manager.IsSiteLicense OrElse manager.IsEvaluationLicense)
        Assert.Contains(NameOf(LicenseManager.IsEvaluationLicense), propertyChanges)
        Assert.False(manager.IsSupportExpiredWarningVisible)
        Assert.False(Await manager.InstallLicenseKeyAsync("ANY-KEY"))
        Assert.Equal("", manager.FeaturesCode)
    End Function
End Class
