Imports Zalnevel

Public Class LicensingSettingsTests

    <Fact>
    Public Sub CloudHostedSettingsAreReadFromTheHostConfig()
        ' The arguments alternate name and value; the address and API override carry trailing
        ' slashes, the override value has padding and capitals, and the log flag is in capitals.
        Isolated.Run(Isolated.HostFolder("PCLSAddress", "127.0.0.1/", "PCLSPort", "3050", "InstallKey", "12345678",
                                         "PCLSAddressApiOverride", "http://127.0.0.1:9/", "LicensingClientOverride", " LEGACY ",
                                         "LicensingClientLog", "TRUE"), AddressOf CloudHosted)
    End Sub

    ''' <summary>
    ''' The expectations show that a trailing slash is dropped from both addresses, that the
    ''' override matches regardless of case and surrounding spaces, that TRUE in capitals turns
    ''' logging on, and that port 3050 counts as cloud hosted.
    ''' </summary>
    Private Shared Sub CloudHosted()
        Assert.True(Licensing.IsCloudHosted)
        Assert.Equal(3050, Licensing.PCLSPort)
        Assert.Equal("127.0.0.1", Licensing.PCLSAddress)
        Assert.Equal("12345678", Licensing.InstallKey)
        Assert.Equal("http://127.0.0.1:9", Licensing.LicensingApiAddress)
        Assert.True(Licensing.IsLicensingOverrideLegacy)
        Assert.False(Licensing.IsLicensingOverrideApi)
        Assert.True(Licensing.IsLogEnabled)
    End Sub

    <Fact>
    Public Sub CustomLocalPortAndBadInstallKey()
        ' Against the cloud test, the install key here has seven digits instead of eight, and the
        ' log flag has a leading space.
        Isolated.Run(Isolated.HostFolder("PCLSPort", "3050", "IsPortNumberCustomLocal", "false", "InstallKey", "1234567",
                                         "LicensingClientOverride", "api", "LicensingClientLog", " true"), AddressOf CustomLocal)
    End Sub

    Private Shared Sub CustomLocal()
        ' Any value of IsPortNumberCustomLocal makes the installation local.
        Assert.False(Licensing.IsCloudHosted)
        ' An install key one digit short is expected to read back as empty rather than as given.
        Assert.Equal("", Licensing.InstallKey)
        Assert.True(Licensing.IsLicensingOverrideApi)
        Assert.True(Licensing.IsUsingLicensingAPI)
        ' A leading space is ignored in the override in the cloud test, yet " true" is expected to
        ' leave logging off.
        Assert.False(Licensing.IsLogEnabled)
        ' No API override is set here, so the address is expected to fall back to the default.
        Assert.Equal(Licensing.DefaultPCLSAddressApi, Licensing.LicensingApiAddress)
    End Sub

    <Fact>
    Public Sub DefaultPortOrNoPortIsNotCloudHosted()
        ' Two separate configurations in one test: port 2020, then a port value that is not a
        ' number.
        Isolated.Run(Isolated.HostFolder("PCLSPort", "2020"), AddressOf DefaultPort)
        Isolated.Run(Isolated.HostFolder("PCLSPort", "none"), AddressOf NoPort)
    End Sub

    Private Shared Sub DefaultPort()
        Assert.False(Licensing.IsCloudHosted)
        ' Port 2020 is read back as given, yet unlike 3050 it does not make the installation cloud
        ' hosted.
        Assert.Equal(2020, Licensing.PCLSPort)
    End Sub

    Private Shared Sub NoPort()
        Assert.False(Licensing.IsCloudHosted)
        ' A port that does not parse as a number is expected to read as -1.
        Assert.Equal(-1, Licensing.PCLSPort)
    End Sub

End Class
