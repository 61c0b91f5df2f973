' The licence tests share LicenseManager's and PersistentStore's state, so they stay in one class.
Public Class LicenseTests

    ''' <summary>
    ''' The store is initialized once, before any test here reads or writes it, as application
    ''' startup does.
    ''' </summary>
    Shared Sub New()
        PersistentStore.Initialize()
    End Sub

    <Fact>
    Public Sub EmptyAndInvalidKeysAreRefused()
        Assert.False(LicenseManager.Register(0))
        Assert.False(LicenseManager.Register(123))
    End Sub

    <Fact>
    Public Sub TrialStartedMoreThanTenDaysAgoIsExpired()
        ' A start date 11 days back lies past the ten-day trial, so after hq the state must be
        ' TrialExpired.
        PersistentStore.SetValue("FirstExecutionDate", StorageScope.Machine, Now.AddDays(-11))
        LicenseManager.hq()
        Assert.Equal(LicenseStatus.TrialExpired, LicenseManager.State)
        Assert.False(LicenseManager.IsAllowed())
        Dim text As String = String.Empty
        Dim color As Drawing.Color
        LicenseManager.GetStatus(text, color)
        Assert.Equal(LicenseManager.WarningColor, color)
    End Sub

    <Fact>
    Public Sub FirstRunSavesTheDateAndStartsTheTrial()
        ' Clearing the stored date makes this look like a first run. Afterwards a DateTime must
        ' have been saved.
        PersistentStore.SetValue("FirstExecutionDate", StorageScope.Machine, Nothing)
        LicenseManager.hq()
        Assert.IsType(Of DateTime)(PersistentStore.GetValue("FirstExecutionDate", StorageScope.Machine))
        Assert.Equal(LicenseStatus.TrialActive, LicenseManager.State)
        Assert.True(LicenseManager.IsAllowed())
    End Sub

    <Fact>
    Public Sub RegistrationFlagWithoutValidNumberIsFullExpired()
        LicenseManager.SaveRegistrationFlag(True)
        Try
            LicenseManager.hq()
            Assert.Equal(LicenseStatus.FullExpired, LicenseManager.State)
            Assert.False(LicenseManager.IsAllowed())
        Finally
            ' The flag is reset even on failure, because the other tests share this state.
            LicenseManager.SaveRegistrationFlag(False)
        End Try
    End Sub

End Class
