Imports System.Configuration
Imports System.IO
Imports System.Net
Imports Zalnevel.Licensing
Imports zalnevel.select.aws.licensing.dto
Imports zalnevel.select.aws.licensing.dto.Request
Imports zalnevel.select.aws.licensing.dto.Response
Imports Zalnevel.AwsService.Api

<CLSCompliant(False)>
Public NotInheritable Class Licensing

    Private Shared _client As ILicensingClient = Nothing
    Private Shared _clientApi As ILicensingClient = Nothing
    Private Shared _hostCentersSettings As HostCentersSettings
    Private Shared _configSettings As ConfigSettings

    Public Shared Sub CreateClient()

        ' IsUsingLicensingAPI reads _hostCentersSettings without a null check, so a
        ' placeholder must exist before any branch below runs.
        If _hostCentersSettings Is Nothing Then
            _hostCentersSettings = New HostCentersSettings(False, False, -1)
        End If

        'If not Cloud Based OR LicensingClientOverride already Legacy
        If Not Licensing.IsCloudHosted OrElse Licensing.IsLicensingOverrideLegacy Then
            'Setup the legacy client
            If _client Is Nothing Then
                _client = New LicensingClient()

            End If
            _hostCentersSettings = New HostCentersSettings(True, False, -1)

            ' The legacy path never contacts the cloud licensing service.
            Exit Sub
        End If

        'Call InitializeLicensingConfiguration if needed
        Dim apiDal As Zalnevel.AwsService.Api.Dal = Nothing
        ' When settings are already initialized, apiDal stays Nothing.
        If Not _hostCentersSettings.IsLicensingInitialized Then
            apiDal = Licensing.InitializeLicensingConfiguration()
        End If

        ' This must be read after initialization, because without an override it comes from
        ' _hostCentersSettings, which InitializeLicensingConfiguration has just replaced.
        If Licensing.IsUsingLicensingAPI Then
            If _clientApi Is Nothing Then
                _clientApi = New LicensingClientApi(apiDal, _hostCentersSettings.Ikn, Licensing.PCLSPort, Licensing.IsLogEnabled)
            End If
            ' Only one client is kept per mode, so GetClient returns the instance that matches
            ' IsUsingLicensingAPI.
            _client = Nothing
        Else
            If _client Is Nothing Then
                _client = New LicensingClient()
            End If
            _clientApi = Nothing

        End If

    End Sub

    Private Shared Function InitializeLicensingConfiguration() As Dal
        Dim logWriter As LogWriter = Nothing
        If IsLogEnabled Then
            logWriter = New LogWriter()
            logWriter.StartStopWatch()
        End If
        Dim FunctionName As String = "[InitializeLicensingConfiguration]"
        Dim ApiEndpoint As String = "v1/licensingConfiguration"
        Dim signatureHelper As New SignatureHelper()
        Dim contentSignature As New ContentSignature(signatureHelper.SignatureHeader, signatureHelper.B1, signatureHelper.B2)
        Dim configurationDal As Dal = New Dal(LicensingApiAddress, contentSignature, Nothing, Nothing)
        Dim ikn As Integer?
        ' InstallKey is either "" or 8 digits, so this parse cannot fail. An empty key sends
        ' IKN as Nothing.
        If Not String.IsNullOrEmpty(InstallKey) Then ikn = Integer.Parse(InstallKey)
        Dim request As New ConfigRequest With {.IKN = ikn, .Port = Licensing.PCLSPort, .TimeStamp = configurationDal.GetTimeStamp()}

        Dim serviceResponse As ServiceResponse(Of ConfigResponse)

        ' Transport or parse failures are not rethrown. They are logged when logging is on and
        ' treated as no reply.
        Try
            serviceResponse = configurationDal.PostSyncT(Of ConfigResponse)(ApiEndpoint, request)
        Catch ex As Exception
            If logWriter IsNot Nothing Then
                logWriter.WriteLogMessage($"{FunctionName} {ApiEndpoint}, {ex}")
            End If
            serviceResponse = Nothing
        End Try

        ' Only status 200 counts as success. Any other status, or an exception from the post,
        ' falls through to the legacy defaults.
        If serviceResponse IsNot Nothing AndAlso serviceResponse.HTTPStatus = 200 Then

            ' This all-empty reply means the server knows no cloud settings for this port. It
            ' returns before the checks below on purpose: the reply has IsActive False and
            ' would otherwise throw "not active". Moving it below those checks turns this case
            ' into an error.
            If serviceResponse.Response.IsValid AndAlso serviceResponse.Response.IKN = "" AndAlso serviceResponse.Response.IsActive = False AndAlso serviceResponse.Response.IsUsingApi = False AndAlso serviceResponse.Response.TimeDriftError = False AndAlso serviceResponse.Response.OauthUrl = "" AndAlso serviceResponse.Response.OauthSecret = "" AndAlso serviceResponse.Response.OauthClientId = "" Then
                '-> The LicensingServer determined IsValid is true, the IKN is Empty, it is NOT considered Active, it is NOT considered UsingApi, TimeDrift is False, the OAuth2 values are Empty.
                _hostCentersSettings = New HostCentersSettings(True, False, -1)
                ' CreateClient then gets no Dal, and IsUsingLicensingAPI is False unless the
                ' "api" override is set.
                Return Nothing
            End If


            ' Now we can look at Error Handling and new use cases. 
            If serviceResponse.Response.IsValid = False Then
                ' These exceptions propagate out of CreateClient. They are checked in this
                ' order, so a reply with several faults reports the first one only.
                Throw New ApplicationException($"{ApiErr}There is an IKN and Port mismatch in Cloud Hosting settings.")
            End If

            If serviceResponse.Response.IsActive = False Then
                Throw New ApplicationException($"{ApiErr}This center is not active in Cloud Hosting settings.")
            End If

            If serviceResponse.Response.TimeDriftError = True Then
                Throw New ApplicationException($"{ApiErr}Licensing Server reported a Time Drift Error. The Users machine clock needs to be adjusted.")

            End If

            'For a successfully reply from a valid CloudHosted API Settings
            'At this point ideally IKN  will have a valid value and OAuth2 should have values

            If Not String.IsNullOrEmpty(serviceResponse.Response.IKN) AndAlso serviceResponse.Response.IKN.Length = 8 AndAlso Integer.TryParse(serviceResponse.Response.IKN, 0) = True Then
                'As expected a Server provided IKN is a numeric 8 digit string
            Else
                ' Case 10 - IKN could not be mapped, anything else goes wrong, tell programmer there is a bug. 

                Throw New ApplicationException($"{ApiErr}Licensing Server returned invalid IKN for Port: {Licensing.PCLSPort}")
            End If

            If String.IsNullOrEmpty(serviceResponse.Response.OauthUrl) OrElse String.IsNullOrEmpty(serviceResponse.Response.OauthClientId) OrElse String.IsNullOrEmpty(serviceResponse.Response.OauthSecret) Then
                ' Case 12  - When it is the IKN and port of a Cloud Hosted center, the OAuth2 keys MUST ALWAYS exist.
                Throw New ApplicationException($"{ApiErr}Licensing Server returned invalid or empty OAuth2 values.")
            End If
            ' Parsing cannot fail here because the IKN was checked above to be exactly 8
            ' characters and numeric. For example, "00012345" becomes 12345.
            _hostCentersSettings = New HostCentersSettings(True, serviceResponse.Response.IsUsingApi, Integer.Parse(serviceResponse.Response.IKN))
        Else
            'On anything else, this user does not have access to the Licensing API or can NEVER do so until next version sends the Default IKN
            _hostCentersSettings = New HostCentersSettings(True, False, -1)

            ' Logging the raw error body is the only trace left of a failed call. The settings
            ' stay at the legacy defaults just assigned.
            If configurationDal IsNot Nothing AndAlso Not String.IsNullOrEmpty(configurationDal.RawErrorContent) AndAlso logWriter IsNot Nothing Then
                logWriter.WriteLogMessage($"{FunctionName} {ApiEndpoint}, {configurationDal.RawErrorContent}")
            End If
        End If

        Dim apiDal As Dal = Nothing
        If Licensing.IsUsingLicensingAPI AndAlso serviceResponse IsNot Nothing AndAlso serviceResponse.HTTPStatus = 200 Then
            ' The OAuth values come from a reply whose URL, client id and secret were checked
            ' as non-empty above. An "api" override without such a reply gets no Dal.
            Dim oauth As New Cognito(serviceResponse.Response.OauthUrl, serviceResponse.Response.OauthClientId, serviceResponse.Response.OauthSecret, "zalnevel-select-licensing-server-api/api_access")
            ' This authenticated Dal shares the content signature of the configuration call
            ' and is the one returned to CreateClient.
            apiDal = New Dal(LicensingApiAddress, contentSignature, oauth, Nothing)
        End If


        ' This runs only when no check above threw, so failed validations log no duration.
        If logWriter IsNot Nothing Then
            logWriter.WriteLogMessage($"{FunctionName} {ApiEndpoint} Duration: {logWriter.GetElapsedMilliseconds()}")
            logWriter.Dispose()
        End If



        Return apiDal
    End Function

    ''' <summary>
    ''' This prefix is added to every message thrown by InitializeLicensingConfiguration.
    ''' </summary>
    Public Const ApiErr As String = "Licensing API: "


    ''' <summary>
    ''' The client is only created once. Later calls with a different host or port are ignored
    ''' and leave the existing client in place.
    ''' </summary>
    Public Shared Sub CreateClient(ByVal host As String, ByVal port As Integer)
        If _client Is Nothing Then
            _client = New LicensingClient(host, port)
            _hostCentersSettings = New HostCentersSettings(True, False, -1)
        End If
    End Sub


    ''' <summary>
    ''' Creates API Client
    ''' </summary>
    ''' <param name="apiDal">Customized API Dal</param>
    ''' <param name="ikn">Zalnevel Installation Key</param>
    ''' <param name="port">Server Port Number</param>
    ''' <param name="isLogEnabled">Diagnostic Mode</param>
    Public Shared Sub CreateClientApi(ByVal apiDal As Dal, ByVal ikn As Integer, ByVal port As Integer, ByVal isLogEnabled As Boolean)
        ' The client is only created once. Later calls with another Dal, IKN or port do not
        ' replace it.
        If _clientApi Is Nothing Then
            _clientApi = New LicensingClientApi(apiDal, ikn, port, isLogEnabled)
            _hostCentersSettings = New HostCentersSettings(True, True, ikn)
        End If
    End Sub

    ''' <summary>
    ''' Nullable client for the best available Legacy or API options
    ''' </summary>
    ''' <returns>ILicensingClient - Becomes Null when no event applies</returns>
    Public Shared Function GetClient() As ILicensingClient

        ' A non-cloud installation gets the legacy client without initialization. A cloud
        ' installation gets Nothing until initialization has run.
        If Licensing.IsCloudHosted = False Then
            Return _client

        ElseIf _hostCentersSettings IsNot Nothing AndAlso _hostCentersSettings.IsLicensingInitialized Then

            If Licensing.IsUsingLicensingAPI Then
                Return _clientApi
            Else
                Return _client
            End If
        Else
            Return Nothing
        End If
    End Function

    Private Shared Function GetConfigSettings() As ConfigSettings
        Try
            Dim zalnevelConfig As Configuration = GetZalnevelConfig()
            Dim configPclsAddress As String = ReadConfigSetting(zalnevelConfig, "PCLSAddress", "").Trim
            Dim pCLSPortText As String = ReadConfigSetting(zalnevelConfig, "PCLSPort", "").Trim
            ' Any non-empty value turns this on, including "false" or "0".
            Dim isPortNumberCustomLocal As Boolean = Not String.IsNullOrEmpty(ReadConfigSetting(zalnevelConfig, "IsPortNumberCustomLocal", "").Trim)
            Dim configInstallKey As String = ReadConfigSetting(zalnevelConfig, "InstallKey", "").Trim
            Dim pCLSAddressApiOverride As String = ReadConfigSetting(zalnevelConfig, "PCLSAddressApiOverride", "").Trim
            Dim licensingClientOverride As String = ReadConfigSetting(zalnevelConfig, "LicensingClientOverride", "").Trim
            ' This value is not trimmed. "true" in any case or "1" enables logging, but "
            ' true" does not.
            Dim licensingClientLogText As String = ReadConfigSetting(zalnevelConfig, "LicensingClientLog", "False")
            Dim cloudClientFileBaseUri As String = ReadConfigSetting(zalnevelConfig, "ZalnevelCloudClientFileBaseUri", "").Trim

            ' Remove trailing "/" from potential PCLS and api specific addresses as this client adds a trailing "/" to the BaseUri
            If configPclsAddress.EndsWith("/") Then
                configPclsAddress = configPclsAddress.TrimEnd("/"c)
            End If
            If pCLSAddressApiOverride.EndsWith("/") Then
                pCLSAddressApiOverride = pCLSAddressApiOverride.TrimEnd("/"c)
            End If

            ' A key is kept only if it is exactly 8 characters and parses as an Integer.
            ' Otherwise it becomes "".
            If Not (configInstallKey.Length = 8 AndAlso Integer.TryParse(configInstallKey, 0) = True) Then
                configInstallKey = ""
            End If

            ' An empty or non-numeric port becomes -1, which IsCloudHosted treats as not cloud
            ' hosted.
            Dim configPclsPort As Integer = If(Integer.TryParse(pCLSPortText, 0), Integer.Parse(pCLSPortText), -1)

            Dim licensingClientLog As Boolean = licensingClientLogText.ToLower = "true" OrElse licensingClientLogText = "1"

            Return New ConfigSettings(configPclsAddress, configPclsPort, isPortNumberCustomLocal, configInstallKey, pCLSAddressApiOverride, licensingClientOverride, licensingClientLog, cloudClientFileBaseUri)
        Catch
            ' Any failure while reading the configuration yields all defaults. Port -1 then
            ' makes the installation count as not cloud hosted.
            Return New ConfigSettings("", -1, False, "", "", "", False, "")
        End Try
    End Function

    Private Shared Function ReadConfigSetting(ByVal zalnevelConfig As Configuration, key As String, defaultValue As String) As String
        Dim element As KeyValueConfigurationElement = zalnevelConfig.AppSettings.Settings(key)
        ' An empty value is treated the same as a missing key.
        If element Is Nothing OrElse String.IsNullOrEmpty(element.Value) Then Return defaultValue
        Return element.Value
    End Function

    Public Shared Function GetZalnevelConfig() As Configuration

        'First check current directory for Zalnevel.exe
        Dim zalnevelExePath As String = Path.Combine(Directory.GetCurrentDirectory(), "Zalnevel.exe")
        If Not File.Exists(zalnevelExePath) Then
            Dim zalnevelDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            zalnevelDirectory = Path.Combine(zalnevelDirectory, "Zalnevel\Client")
            ' If current directory is not a subdirectory of 64-bit Zalnevel Client dir, check there next
            If Not zalnevelExePath.StartsWith(zalnevelDirectory) Then
                zalnevelExePath = Path.Combine(zalnevelDirectory, "Zalnevel.exe")
            End If
        End If
        Return ConfigurationManager.OpenExeConfiguration(zalnevelExePath)
    End Function

    Public Shared ReadOnly Property IsCloudHosted As Boolean
        Get
            ' Settings are read once per process and cached, so later edits to the
            ' configuration file are not seen.
            If _configSettings Is Nothing Then
                _configSettings = GetConfigSettings()
            End If

            ' Custom Local can be any port.
            If _configSettings.IsPortNumberCustomLocal Then Return False

            'A Port value of -1 is only returned from an unhandled exception in the ConfigSettings private function returning an invalid or missing Port value.
            If PCLSPort = -1 Then Return False

            ' The installation is cloud hosted only when a port is set and differs from 2020.
            ' For example, 2020 gives False and 3050 gives True.
            Return PCLSPort <> DefaultServerPort
        End Get
    End Property

    Public Shared ReadOnly Property PCLSAddress As String
        Get
            If _configSettings Is Nothing Then
                _configSettings = GetConfigSettings()
            End If
            Return _configSettings.PCLSAddress
        End Get
    End Property

    Public Shared ReadOnly Property PCLSPort As Integer
        Get
            If _configSettings Is Nothing Then
                _configSettings = GetConfigSettings()
            End If
            Return _configSettings.PCLSPort
        End Get
    End Property

    'This Check for IsCloudHostedModel locally is used to determine IKN will always need to be passed or to look up Settings from LCS by Port and DB ID.
    'NOTE: This ValueSet Port is "Custom Local" and IKN Needs to be looked up by IKN and Port, not DB ID and Port.
    'For the Common case using the "Default Zalnevel Server Port" the local IKN is ignored and the IKN is lookedup by DB ID and Port.
    Public Shared ReadOnly Property InstallKey As String
        Get
            If _configSettings Is Nothing Then
                _configSettings = GetConfigSettings()
            End If
            Return _configSettings.InstallKey
        End Get
    End Property

    Public Shared ReadOnly Property LicensingApiAddress As String
        Get
            If _configSettings Is Nothing Then
                _configSettings = GetConfigSettings()
            End If

            Return If(String.IsNullOrEmpty(_configSettings.PCLSAddressApiOverride), DefaultPCLSAddressApi, _configSettings.PCLSAddressApiOverride)
        End Get
    End Property

    Public Shared ReadOnly Property IsLicensingOverrideLegacy As Boolean
        Get
            If _configSettings Is Nothing Then
                _configSettings = GetConfigSettings()
            End If

            ' The comparison ignores case, so "Legacy" and "LEGACY" both match. Surrounding
            ' spaces were already trimmed when the setting was read.
            Return _configSettings.LicensingClientOverride.ToLower = "legacy"

        End Get
    End Property

    Public Shared ReadOnly Property IsLicensingOverrideApi As Boolean
        Get
            If _configSettings Is Nothing Then
                _configSettings = GetConfigSettings()
            End If


            Return _configSettings.LicensingClientOverride.ToLower = "api"
        End Get
    End Property


    ''' <summary>
    ''' Determined by Legacy Override, Override Api, or by HostCenterSetting based on LCS Values
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property IsUsingLicensingAPI As Boolean
        Get
            'Explicit Override
            If IsLicensingOverrideApi Then
                Return True
            ElseIf IsLicensingOverrideLegacy Then
                Return False
            End If

            ' This needs _hostCentersSettings to be set, which CreateClient does before
            ' anything else. An explicit "api" or "legacy" override wins over whatever the
            ' server returned.
            Return _hostCentersSettings.IsUsingLicensingApi

        End Get
    End Property

    Public Shared ReadOnly Property IsLogEnabled As Boolean
        Get
            If _configSettings Is Nothing Then
                _configSettings = GetConfigSettings()
            End If
            Return _configSettings.LicensingClientLog
        End Get
    End Property


    Public Shared ReadOnly Property LegacyCloudClientFileBaseUri As String
        Get
            If _configSettings Is Nothing Then
                _configSettings = GetConfigSettings()
            End If
            ' For legacy use the original cloud client file base URI. [Use old CDN endpoint for legacy clients]
            Return If(String.IsNullOrEmpty(_configSettings.LegacyCloudClientFileBaseUri), "cdn.files.example", _configSettings.LegacyCloudClientFileBaseUri)
        End Get
    End Property

    Public Shared ReadOnly Property DefaultServerPort As Integer
        Get
            'Used to look up Cloud Hosted limited information when the GUI needs to look up CloudHosting Information
            Return Constants.ServerListeningPort
        End Get
    End Property

    Public Shared ReadOnly Property DefaultPCLSAddressApi As String
        Get
            Return "https://service.example"
        End Get
    End Property

    Public Shared Function SearchForLicensingServers(ByVal broadcastAddress As IPAddress, ByVal millisecondsTimeout As Integer) As ArrayList
        Return LicensingServersSearcher.SearchForLicensingServers(broadcastAddress, millisecondsTimeout)
    End Function
End Class
