Imports Zalnevel.UpgradeCheck
Imports Zalnevel.UpgradeCheck.UpgradeCheck

''' <summary>
''' Feeds the checker and the individual rules fixed versions instead of the machine's own, and
''' checks how each rule's outcome combines into the overall result.
''' </summary>
Public Class UpgradeRequirementCheckerTests

    Private Shared Function Versions(ParamArray values As String()) As Dictionary(Of String, Version)
        Dim result As New Dictionary(Of String, Version)
        For i = 0 To values.Length - 1
            ' Keys "v0", "v1", … by position. A repeated value still gets its own key.
            result("v" & i) = New Version(values(i))
        Next
        Return result
    End Function

    Private Shared Function Check(ParamArray rules As IVersionCheckRule()) As UpgradeCheckResult
        Return New UpgradeRequirementChecker(rules).CheckUpgradeRequirements()
    End Function

    ''' <summary>
    ''' The highest of the two installed versions is 4.7.2, and the rule is met. DotNetOld, with
    ''' only 4.6.2, fails, as the Failure cases below show.
    ''' </summary>
    Private Shared ReadOnly DotNetOk As IVersionCheckRule = New DotNetVersionCheck(Versions("3.5", "4.7.2"))
    Private Shared ReadOnly DotNetOld As IVersionCheckRule = New DotNetVersionCheck(Versions("4.6.2"))
    Private Shared ReadOnly SqlOld As IVersionCheckRule = New SqlNativeClientVersionCheck(Versions("11.0.2100"))

    <Fact>
    Public Sub AllRulesMetGiveSuccess()
        Dim result = Check(DotNetOk, New CrystalRuntimeVersionCheck(Versions("13.0.21.2533")), New SqlNativeClientVersionCheck(Versions("11.3.6538")))
        Assert.Equal(UpgradeOverallResult.Success, result.OverallResult)
        Assert.True(result.MeetsRequirements)
        Assert.Equal(3, result.Requirements.Count)
    End Sub

    <Fact>
    Public Sub WarningOnlyFromSuccessAndFailureIsSticky()
        ' Success plus a warning gives Warning, and a Warning result does not meet the
        ' requirements.
        Assert.Equal(UpgradeOverallResult.Warning, Check(DotNetOk, SqlOld).OverallResult)
        Assert.False(Check(DotNetOk, SqlOld).MeetsRequirements)
        Assert.Equal(UpgradeOverallResult.Failure, Check(DotNetOld, SqlOld).OverallResult)
        ' Once a rule fails, the overall result stays Failure, whatever the order and even when a
        ' passing rule follows.
        Assert.Equal(UpgradeOverallResult.Failure, Check(SqlOld, DotNetOld, DotNetOk).OverallResult)
        Assert.Equal(UpgradeOverallResult.Failure, Check(New CrystalRuntimeVersionCheck(Versions("13.0.20.2343"))).OverallResult)
        ' An empty installed-version set fails the Crystal rule rather than being skipped.
        Assert.Equal(UpgradeOverallResult.Failure, Check(New CrystalRuntimeVersionCheck(New Dictionary(Of String, Version))).OverallResult)
    End Sub

    <Fact>
    Public Sub NoRulesGiveNothing()
        ' Both an empty rule list and Nothing give Nothing, not an empty result, so callers must
        ' check for it.
        Assert.Null(New UpgradeRequirementChecker(New List(Of IVersionCheckRule)).CheckUpgradeRequirements())
        Assert.Null(New UpgradeRequirementChecker(Nothing).CheckUpgradeRequirements())
    End Sub

    <Fact>
    Public Sub RuleArgumentsAreChecked()
        Assert.Throws(Of ArgumentNullException)(Function() New DotNetVersionCheck(Nothing))
    End Sub

    ''' <summary>
    ''' Builds the rule from a made-up OperatingSystem and version info with only wProductType set,
    ''' so no real system is queried.
    ''' </summary>
    Private Shared Function Windows(version As String, productType As Byte, Optional platform As PlatformID = PlatformID.Win32NT) As VersionCheckResult
        Dim info As New OSVERSIONINFOEX With {.wProductType = productType}
        Return New WindowsVersionCheck(New OperatingSystem(platform, New Version(version)), info).CheckVersion()
    End Function

    <Fact>
    Public Sub WindowsMinimumsFollowTheVersion()
        Assert.True(Windows("6.1.7601", WindowsVersionCheck.VER_NT_WORKSTATION).MeetsRequirement)
        Assert.False(Windows("6.1.7600", WindowsVersionCheck.VER_NT_WORKSTATION).MeetsRequirement)
        ' Windows 8 workstation needs 8.1, Server 2012 keeps 6.2.9200.
        Dim win8 = Windows("6.2.9200", WindowsVersionCheck.VER_NT_WORKSTATION)
        Assert.Equal(New Version(6, 3, 9600), win8.MinimumRequiredVersion)
        Assert.False(win8.MeetsRequirement)
        Assert.True(Windows("6.2.9200", WindowsVersionCheck.VER_NT_SERVER).MeetsRequirement)
        ' 10.0.10586 is below the workstation minimum, and 10.0.14393 meets it.
        Assert.False(Windows("10.0.10586", WindowsVersionCheck.VER_NT_WORKSTATION).MeetsRequirement)
        Assert.True(Windows("10.0.14393", WindowsVersionCheck.VER_NT_WORKSTATION).MeetsRequirement)
        ' Version 5.1.2600 with product type 1 gets the 6.1.7601 minimum.
        Assert.Equal(New Version(6, 1, 7601), Windows("5.1.2600", 1).MinimumRequiredVersion)
        ' A platform other than Win32NT fails even with a version that passes on Win32NT.
        Assert.False(Windows("10.0.14393", 1, PlatformID.Unix).MeetsRequirement)
    End Sub

    <Fact>
    Public Sub ReleaseNumbersMapToVersions()
        ' A release number below the lowest one mapped gives an empty string, not Nothing.
        Assert.Equal(String.Empty, DotNetVersionsFromRegistry.GetSpecific45PlusVersion(378388))
        Assert.Equal("4.5", DotNetVersionsFromRegistry.GetSpecific45PlusVersion(378389))
        Assert.Equal("4.5.1", DotNetVersionsFromRegistry.GetSpecific45PlusVersion(378675))
        Assert.Equal("4.5.2", DotNetVersionsFromRegistry.GetSpecific45PlusVersion(379893))
        Assert.Equal("4.6", DotNetVersionsFromRegistry.GetSpecific45PlusVersion(393295))
        Assert.Equal("4.6.1", DotNetVersionsFromRegistry.GetSpecific45PlusVersion(394254))
        Assert.Equal("4.6.2", DotNetVersionsFromRegistry.GetSpecific45PlusVersion(400000))
        Assert.Equal("4.7", DotNetVersionsFromRegistry.GetSpecific45PlusVersion(460798))
        Assert.Equal("4.7.1", DotNetVersionsFromRegistry.GetSpecific45PlusVersion(461308))
        Assert.Equal("4.7.2", DotNetVersionsFromRegistry.GetSpecific45PlusVersion(528040))
    End Sub

    <Fact>
    Public Sub DisplayShowsTheHighestVersion()
        Dim result As New VersionCheckResult With {.InstalledVersions = Versions("6.1.7601.0", "6.0.6002.5")}
        ' The highest version wins whatever the key order, and a zero fourth part is dropped from
        ' the display ("6.1.7601.0" becomes "6.1.7601"). A non-zero fourth part, as in
        ' 13.0.21.2533, is kept.
        Assert.Equal("6.1.7601", result.MaxInstalledVersionDisplay)
        result.InstalledVersions = Versions("13.0.21.2533")
        Assert.Equal("13.0.21.2533", result.MaxInstalledVersionDisplay)
        ' DotNetOk's highest version is 4.7.2, but only its first three characters are compared
        ' here.
        Assert.Equal("4.7", DotNetOk.CheckVersion().MaxInstalledVersionDisplay.Substring(0, 3))
        Assert.Equal("4.7.2", New DotNetVersionCheck(Versions("4.7.2")).CheckVersion().MaxInstalledVersionDisplay)
        ' For the .NET rule, "4.0.0" is displayed as "4.0".
        Assert.Equal("4.0", New DotNetVersionCheck(Versions("4.0.0")).CheckVersion().MaxInstalledVersionDisplay)
        result.InstalledVersions = New Dictionary(Of String, Version)
        ' No installed versions give an empty display string.
        Assert.Equal(String.Empty, result.MaxInstalledVersionDisplay)
    End Sub

End Class
