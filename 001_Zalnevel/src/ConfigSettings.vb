''' <summary>
''' The licensing settings that Licensing reads once from the Zalnevel configuration file.
''' </summary>
Public NotInheritable Class ConfigSettings

    ''' <summary>
    ''' cloudClientFileBaseUri is stored as LegacyCloudClientFileBaseUri. Every value is kept
    ''' exactly as passed, and none can change after construction.
    ''' </summary>
    Public Sub New(pclsAddress As String, pclsPort As Integer, isPortNumberCustomLocal As Boolean, installKey As String,
                   pclsAddressApiOverride As String, licensingClientOverride As String, licensingClientLog As Boolean,
                   cloudClientFileBaseUri As String)
        Me.PCLSAddress = pclsAddress
        Me.PCLSPort = pclsPort
        Me.IsPortNumberCustomLocal = isPortNumberCustomLocal
        Me.InstallKey = installKey
        Me.PCLSAddressApiOverride = pclsAddressApiOverride
        Me.LicensingClientOverride = licensingClientOverride
        Me.LicensingClientLog = licensingClientLog
        ' The property name differs from the parameter name, so a search for the parameter name
        ' will not find its readers.
        Me.LegacyCloudClientFileBaseUri = cloudClientFileBaseUri
    End Sub

    Public ReadOnly Property PCLSAddress As String
    Public ReadOnly Property PCLSPort As Integer
    Public ReadOnly Property IsPortNumberCustomLocal As Boolean
    Public ReadOnly Property InstallKey As String
    ''' <summary>
    ''' Both overrides are stored as given, with no check on their form.
    ''' </summary>
    Public ReadOnly Property PCLSAddressApiOverride As String
    Public ReadOnly Property LicensingClientOverride As String
    Public ReadOnly Property LicensingClientLog As Boolean
    Public ReadOnly Property LegacyCloudClientFileBaseUri As String

End Class
