Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Threading
Imports Ionic.Zip
Imports Zalnevel.DataTypes
Imports Zalnevel.DataTypes.Collections
Imports Zalnevel.MessageTypes
Imports Zalnevel.Security
''' <summary>
''' Runs the client side of one TCP session with the licensing server: the constructors connect at
''' once, and callers then log on as a user or a device, pick a school, lock screens, manage
''' passwords, read license and registration state, and pull client updates or database backups.
''' Requests go out through the two SendMessage overloads to a MessageDispatcher built in Connect,
''' while messages the server pushes on its own arrive through ProcessResponseEventCallback. The
''' Process* methods deserialize replies into private fields (license, school token, principal,
''' connection strings), which the public properties read back, so most properties need a successful
''' Connect and several need Logon or ChangeSchool first. Disconnect, reached from Dispose, a server
''' logout or kick, or network loss, resets the connection fields. Shared members handle UDP
''' broadcast discovery of servers and appending errors to a text log.
''' </summary>
Public NotInheritable Class LicensingClient
  Implements IDisposable

#Region " Delegates "

  Public Delegate Sub ErrorEncounteredEventHandler( _
        ByVal ex As Exception)
  Public Delegate Sub KickedEventHandler( _
        ByVal kickMessage As String)
  Public Delegate Sub DisconnectedEventHandler( _
        ByVal reason As String)
  ''' <summary>
  ''' Raised through FileTransferProgressChangedHandler, which is registered with StreamHelper only
  ''' while RaiseFileTransferProgressEvents is True.
  ''' </summary>
  Public Delegate Sub FileTransferProgressChangedEventHandler( _
        ByVal bytesSoFar As Long, _
        ByVal bytesTotal As Long)
  Public Delegate Sub InformationMessageEventHandler( _
        ByVal information As String)

#End Region

#Region " Public Events "

  ''' <summary>
  ''' Raised mostly for replies that fail to deserialize, so those failures are reported instead of
  ''' thrown; LicensingClient_ErrorEncountered also handles it and appends the exception to
  ''' LicensingErrorLog.txt.
  ''' </summary>
  Public Event ErrorEncountered As ErrorEncounteredEventHandler
  ''' <summary>
  ''' Raised by ProcessKickMessage, whether the Kick arrives as the reply to a request or
  ''' unsolicited through the dispatcher callback.
  ''' </summary>
  Public Event Kicked As KickedEventHandler
  ''' <summary>
  ''' Raised before Disconnect runs, with _disconnecting already True, so handlers that read
  ''' IsDisconnecting or ForceFormClose see True.
  ''' </summary>
  Public Event Disconnected As DisconnectedEventHandler
  Public Event FileTransferProgressChanged As FileTransferProgressChangedEventHandler
  Public Event InformationMessage As InformationMessageEventHandler

#End Region

#Region " Private Constants "

  ''' <summary>
  ''' Order matters: FileListPrecedenceCompare sorts a path containing an earlier entry before one
  ''' containing a later entry. Matching is by substring, so a path ending in Zalnevel.exe.config
  ''' also matches Zalnevel.exe at index 2 and sorts ahead of one matching Zalnevel.UI.dll at index
  ''' 6.
  ''' </summary>
  Private Shared ReadOnly CriticalFiles As List(Of String) = New List(Of String) From {"Ionic.Zip.Reduced.dll", _
                                                                                       "Zalnevel.Licensing.dll", _
                                                                                       "Zalnevel.exe", _
                                                                                       "ZalnevelUpdater.exe", _
                                                                                       "Zalnevel.DataTypes.dll", _
                                                                                       "Zalnevel.UI.Images.dll", _
                                                                                       "Zalnevel.UI.dll", _
                                                                                       "Zalnevel.Interfaces.dll", _
                                                                                       "CheckInNet.exe", _
                                                                                       "TimeClockNet.exe"}
#End Region

#Region " Private Fields "

  ''' <summary>
  ''' Host and port come either from the constructor arguments or from
  ''' LoadZalnevelLicensingConfiguration; Connect reads both.
  ''' </summary>
  Private _dalHostAddress As String
  Private _dalPort As Integer
  ''' <summary>
  ''' Nothing whenever Disconnect has run; IsConnected checks for that before asking the socket.
  ''' </summary>
  Private _dalClient As TcpClient
  ''' <summary>
  ''' Set by ProcessLoginResponseStepTwo and cleared by Connect, Logout, Disconnect and by login
  ''' replies that fail to deserialize.
  ''' </summary>
  Private _currentUser As ZalnevelPrincipal
  ''' <summary>
  ''' True while Disconnect runs, and set early by ProcessLogout and NetworkAvailabilityChanged so
  ''' event handlers see it; Disconnect's Finally puts it back to False.
  ''' </summary>
  Private _disconnecting As Boolean = False
  Private _downloadedDatabaseBackupFile As String
  ''' <summary>
  ''' Chooses the rule IsLoggedOn applies: a device session has no principal, only the username
  ''' taken from the device login reply.
  ''' </summary>
  Private _loggedOnAsDevice As Boolean = False
  Private _dispatcher As MessageDispatcher
  ''' <summary>
  ''' Int32.MinValue until ChangeSchool runs, then the chosen id, or -1 when ChangeSchool gets an id
  ''' of 0 or less. The Licensed* properties treat any value below 1 as "no school" and fall back to
  ''' the organization flags.
  ''' </summary>
  Private _schoolId As Integer = Int32.MinValue
  ''' <summary>
  ''' Result slot for password requests: callers set it False, send, let ProcessChangePassword or
  ''' ProcessResetPassword fill it from the reply, then read it.
  ''' </summary>
  Private _passwordChanged As Boolean = False
  Private _forcePasswordChange As Boolean = False
  ''' <summary>
  ''' Result slot for UnlockUser, filled by ProcessUnlockUser from the first byte of the reply.
  ''' </summary>
  Private _userUnlocked As Boolean = False
  ''' <summary>
  ''' Loaded from the database after logon. UserHasProgramLimitBlocked stops scanning at the first
  ''' entry past the requested ids, so it expects entries in ascending Module, Section, General,
  ''' Specific order.
  ''' </summary>
  Private _userLimits As UserGroupLimitsCollection = New UserGroupLimitsCollection
  ''' <summary>
  ''' Name and target of the lock LockScreen was granted; UnlockScreen sends these two back to
  ''' release it.
  ''' </summary>
  Private _lockedScreenName As String = Nothing
  Private _lockedTargetId As Integer = Int32.MinValue
  Private _hasLock As Boolean = False
  ''' <summary>
  ''' Last reply to LockScreen; ForceFormClose reads its Granted flag while _hasLock is True.
  ''' </summary>
  Private _lockRequestResponse As LockScreenResponse = Nothing
  Private _raiseFileTransferProgressEvents As Boolean = False
  Private _raiseInformationMessageEvents As Boolean = False
  Private _currentUsername As String = String.Empty

  ''' <summary>
  ''' Filled from the connect reply; Connect reports success only when it is non-empty, and
  ''' ServerVersion parses the version out of it.
  ''' </summary>
  Private _serverBanner As String
  Private _connectionString As String
  Private _connectionStringForReporting As String
  ''' <summary>
  ''' Per-school license details, replaced by ChangeSchool and by both license update requests.
  ''' </summary>
  Private _schoolToken As SchoolChangedResponse
  ''' <summary>
  ''' Filled by the connect reply and replaced by license updates; many properties dereference it
  ''' directly, so they are usable only after a connect reply has deserialized.
  ''' </summary>
  Private _zalnevelLicense As ProgramLicense = Nothing
  Private _zalnevelRegistration As ProgramRegistration = Nothing
  ''' <summary>
  ''' Address of this client as seen by the server; when present, LocalEndPointAddress returns it
  ''' instead of the local socket address.
  ''' </summary>
  Private _clientExternalAddress() As Byte = New Byte() {}
  ''' <summary>
  ''' Filled by ProcessSchoolLicenseList with Dictionary.Add, which throws on a repeated key, so
  ''' GetSchoolTokenInformation clears it before each request.
  ''' </summary>
  Private ReadOnly _licensedModules As Dictionary(Of ModuleTokenType, ModuleLicense) = New Dictionary(Of ModuleTokenType, ModuleLicense)
  ''' <summary>
  ''' _serverFileList, _backupFileList and _schoolTokenList are output slots: a public method sets
  ''' one to Nothing, sends a request, and returns what the matching Process* method stored.
  ''' </summary>
  Private _serverFileList As ArrayList = Nothing
  Private _backupFileList As ArrayList = Nothing
  Private _schoolTokenList As ArrayList = Nothing
  ''' <summary>
  ''' UTC time of the last unforced ServerHasUpdates check, used to throttle those checks to one per
  ''' minute.
  ''' </summary>
  Private _lastLocalUpdateCheck As Date = Date.MinValue
  Private _repairResponse As String = String.Empty
  ''' <summary>
  ''' The checksum dictionary is filled on a thread-pool thread, and the event is set when that
  ''' thread finishes, successfully or not, so the update check can wait on it.
  ''' </summary>
  Private _clientFilesChecksumEvent As ManualResetEvent
  Private _clientFileChecksums As Dictionary(Of String, UInteger)
  Private Const UserInterfaceDateTimeFormat As String = "yyyy-MM-dd HH:mm:ss"
  ''' <summary>
  ''' Opened on demand by WriteLogMessage and closed again after LogDatabaseIdChanges writes its
  ''' line.
  ''' </summary>
  Private _logWriter As StreamWriter = Nothing
  ''' <summary>
  ''' Shared by all instances: each search clears it, the receive thread adds to it under SyncLock,
  ''' and the same list object is returned to the caller.
  ''' </summary>
  Private Shared ReadOnly FoundServerList As New ArrayList
  ''' <summary>
  ''' Nothing until IsFeatureFlagEnabled first needs it; keys are compared in lower case.
  ''' </summary>
  Private _featureFlags As Dictionary(Of String, Boolean) 'Dictionary to store featureflags- key is name of the featureflag

#End Region

#Region " Public Constructors "

  ''' <summary>
  ''' Reads host and port from the client configuration, then connects; any exception from Connect
  ''' comes out of the constructor, so no instance exists when the server cannot be reached.
  ''' </summary>
  Public Sub New()
    MyBase.New()
    LoadZalnevelLicensingConfiguration()
    Connect()
  End Sub

  ''' <summary>
  ''' Uses the given endpoint without reading the configuration; Connect still runs here and its
  ''' exceptions propagate.
  ''' </summary>
  Public Sub New(ByVal host As String, ByVal port As Integer)
    MyBase.New()
    _dalHostAddress = host
    _dalPort = port
    Connect()
  End Sub

#End Region

#Region " Public Properties "

  Public Shared ReadOnly Property DefaultServerPort() As Integer
    Get
      Return Constants.ServerListeningPort
    End Get
  End Property

  Public ReadOnly Property ServerBanner() As String
    Get
      Return _serverBanner
    End Get
  End Property

  Public ReadOnly Property ServerEndPoint() As String
    Get
      ' Produces host and port joined by a colon, for example "server01:5000"; the concatenated
      ' text is itself passed as the format string.
      Return String.Format(_dalHostAddress & ":" & _dalPort)
    End Get
  End Property

  Public ReadOnly Property ServerAddress() As String
    Get
      Return _dalHostAddress
    End Get
  End Property

  Public ReadOnly Property ServerPort() As Integer
    Get
      Return _dalPort
    End Get
  End Property

  Public ReadOnly Property ServerVersion() As Version
    Get
      'This takes the _serverBanner, grabs out the version between "v10." and " - " and 
      'returns a version object built with that version number.  The old code just loaded
      'the licensing files and used their version numbers.  Unfortunately thay caused a
      'problem and didn't match on the installed databases.  On caused this GetListOfClientFilesThatNeedUpdating
      'to return a list of files that couldn't download causing an endless loop in the client updater.
      Try
        If Not String.IsNullOrEmpty(_serverBanner) AndAlso _
            _serverBanner.Contains("v10.") AndAlso _
            _serverBanner.Contains(".") AndAlso _
            _serverBanner.Contains(" - ") Then
          Dim startIndex As Integer = _serverBanner.IndexOf("v10.", StringComparison.Ordinal) + 1
          Dim endIndex As Integer = _serverBanner.IndexOf(" - ", startIndex, StringComparison.Ordinal)
          Return New Version(_serverBanner.Substring(startIndex, endIndex - startIndex))
        End If
      Catch
      End Try
      ' A parameterless Version reads as 0.0, which compares lower than any real version, so
      ' version checks such as UnlockUser's treat an unparseable banner as an old server.
      Return New Version
    End Get
  End Property

  Public ReadOnly Property ConnectionString() As String
    Get
      Return _connectionString
    End Get
  End Property

  Public ReadOnly Property ConnectionStringForReporting() As String
    Get
      Return _connectionStringForReporting
    End Get
  End Property

  Public ReadOnly Property DatabaseId() As String
    Get
      ' DatabaseId, InstallationId, TokenLicense and ClientAccessLicenseCount read the license
      ' from the connect reply and fail if that reply never deserialized.
      Return _zalnevelLicense.DatabaseId
    End Get
  End Property

  Public ReadOnly Property InstallationId() As String
    Get
      Return _zalnevelLicense.InstallationId
    End Get
  End Property

  Public ReadOnly Property TokenLicense() As String
    Get
      Return _zalnevelLicense.TokenLicense
    End Get
  End Property

  Public ReadOnly Property ClientAccessLicenseCount() As Integer
    Get
      Return _zalnevelLicense.ClientAccessLicenses
    End Get
  End Property

  <CLSCompliant(False)>
  Public Function GetPurchasedTokenCount(ByVal licenseProgramType As ProgramType, ByVal tokenType As ModuleTokenType) As UShort

    If licenseProgramType = ProgramType.Undefined OrElse _
        Not _licensedModules.ContainsKey(tokenType) Then
      Return 0
    End If

    Try
      If licenseProgramType = ProgramType.Full Then
        Return _licensedModules(tokenType).FullTokens
      Else
        Return _licensedModules(tokenType).MiniTokens
      End If
    Catch
      Return 0
    End Try

  End Function

  ''' <summary>
  ''' Reads the token stored by ChangeSchool, UpdateTokenUsage or UpdateLicenseInformation.
  ''' </summary>
  Public ReadOnly Property LicenseType() As ProgramType
    Get
      Return _schoolToken.LicenseType
    End Get
  End Property

  Public ReadOnly Property LicensedForFamilyData() As Boolean
    Get
      ' With no school chosen (SchoolID is Int32.MinValue initially or -1 after ChangeSchool(0))
      ' the organization-wide flag decides. With a school, the school token must have a defined
      ' license type and the module flag set. The other Licensed* properties below follow the same
      ' rule.
      If SchoolID < 1 Then
        Return OrganizationLicensedForFamilyData
      Else
        Return LicenseType <> ProgramType.Undefined AndAlso _schoolToken.LicensedForFamilyData
      End If
    End Get
  End Property

  Public ReadOnly Property LicensedForFamilyAccounting() As Boolean
    Get
      If SchoolID < 1 Then
        Return OrganizationLicensedForFamilyAccounting
      Else
        Return LicenseType <> ProgramType.Undefined AndAlso _schoolToken.LicensedForFamilyAccounting
      End If
    End Get
  End Property

  Public ReadOnly Property LicensedForAgencyAccounting() As Boolean
    Get
      If SchoolID < 1 Then
        Return OrganizationLicensedForAgencyAccounting
      Else
        Return LicenseType <> ProgramType.Undefined AndAlso _schoolToken.LicensedForAgencyAccounting
      End If
    End Get
  End Property

  Public ReadOnly Property LicensedForMealTracker() As Boolean
    Get
      If SchoolID < 1 Then
        Return OrganizationLicensedForMealTracker
      Else
        Return LicenseType <> ProgramType.Undefined AndAlso _schoolToken.LicensedForMealTracker
      End If
    End Get
  End Property

  Public ReadOnly Property LicensedForAttendanceTracker() As Boolean
    Get
      If SchoolID < 1 Then
        Return OrganizationLicensedForAttendanceTracker
      Else
        Return LicenseType <> ProgramType.Undefined AndAlso _schoolToken.LicensedForAttendanceTracker
      End If
    End Get
  End Property

  Public ReadOnly Property LicensedForEmployeeData() As Boolean
    Get
      If SchoolID < 1 Then
        Return OrganizationLicensedForEmployeeData
      Else
        Return LicenseType <> ProgramType.Undefined AndAlso _schoolToken.LicensedForEmployeeData
      End If
    End Get
  End Property

  Public ReadOnly Property LicensedForPayroll() As Boolean
    Get
      If SchoolID < 1 Then
        Return OrganizationLicensedForPayroll
      Else
        Return LicenseType <> ProgramType.Undefined AndAlso _schoolToken.LicensedForPayroll
      End If
    End Get
  End Property

  Public ReadOnly Property LicensedForExpensesAndLedger() As Boolean
    Get
      If SchoolID < 1 Then
        Return OrganizationLicensedForExpensesAndLedger
      Else
        Return LicenseType <> ProgramType.Undefined AndAlso _schoolToken.LicensedForExpensesAndLedger
      End If
    End Get
  End Property

  Public ReadOnly Property LicensedForActivityManager() As Boolean
    Get
      If SchoolID < 1 Then
        Return OrganizationLicensedForActivityManager
      Else
        Return LicenseType <> ProgramType.Undefined AndAlso _schoolToken.LicensedForActivityManager
      End If
    End Get
  End Property

  Public ReadOnly Property OrganizationLicensedForFamilyData() As Boolean
    Get
      ' The organization flags come from the license object set by the connect reply, license
      ' updates and GetSchoolTokenInformation.
      Return _zalnevelLicense.OrganizationLicensedForFD
    End Get
  End Property

  Public ReadOnly Property OrganizationLicensedForFamilyAccounting() As Boolean
    Get
      Return _zalnevelLicense.OrganizationLicensedForFA
    End Get
  End Property

  Public ReadOnly Property OrganizationLicensedForAgencyAccounting() As Boolean
    Get
      Return _zalnevelLicense.OrganizationLicensedForAG
    End Get
  End Property

  Public ReadOnly Property OrganizationLicensedForMealTracker() As Boolean
    Get
      Return _zalnevelLicense.OrganizationLicensedForMT
    End Get
  End Property

  Public ReadOnly Property OrganizationLicensedForAttendanceTracker() As Boolean
    Get
      Return _zalnevelLicense.OrganizationLicensedForAT
    End Get
  End Property

  Public ReadOnly Property OrganizationLicensedForEmployeeData() As Boolean
    Get
      Return _zalnevelLicense.OrganizationLicensedForED
    End Get
  End Property

  Public ReadOnly Property OrganizationLicensedForPayroll() As Boolean
    Get
      Return _zalnevelLicense.OrganizationLicensedForPR
    End Get
  End Property

  Public ReadOnly Property OrganizationLicensedForExpensesAndLedger() As Boolean
    Get
      Return _zalnevelLicense.OrganizationLicensedForEL
    End Get
  End Property

  Public ReadOnly Property OrganizationLicensedForActivityManager() As Boolean
    Get
      Return _zalnevelLicense.OrganizationLicensedForAM
    End Get
  End Property

  Public ReadOnly Property LicensingProblems() As Boolean
    Get
      Return _zalnevelLicense.LicensingProblems
    End Get
  End Property

  Public ReadOnly Property SchoolID() As Integer
    Get
      Return _schoolId
    End Get
  End Property

  Public Property RaiseFileTransferProgressEvents() As Boolean
    Get
      Return _raiseFileTransferProgressEvents
    End Get
    Set(ByVal value As Boolean)
      ' The handler is stored on StreamHelper itself rather than on this instance, so the last
      ' client to set the property decides where progress goes, and setting it False removes
      ' whatever handler is there.
      _raiseFileTransferProgressEvents = value
      If value Then
        StreamHelper.TransferProgressDelegate = AddressOf FileTransferProgressChangedHandler
      Else
        StreamHelper.TransferProgressDelegate = Nothing
      End If
    End Set
  End Property

  Public Property RaiseInformationMessageEvents() As Boolean
    Get
      Return _raiseInformationMessageEvents
    End Get
    Set(ByVal value As Boolean)
      _raiseInformationMessageEvents = value
    End Set
  End Property

  Private ReadOnly Property LocalEndPoint() As EndPoint
    Get
      If IsConnected Then
        Return _dalClient.Client.LocalEndPoint
      End If
      Return Nothing
    End Get
  End Property

  Public ReadOnly Property LocalEndPointAddress() As Byte()
    Get
      ' Prefers the address the server reported in the connect reply; otherwise it reads the
      ' socket's local address, which needs _dalClient to exist. These bytes travel with most
      ' requests.
      If _clientExternalAddress IsNot Nothing AndAlso _clientExternalAddress.Length > 0 Then
        Return _clientExternalAddress
      End If
      Return CType(_dalClient.Client.LocalEndPoint, IPEndPoint).Address.GetAddressBytes
    End Get
  End Property

  Public ReadOnly Property RemoteEndPoint() As EndPoint
    Get
      If IsConnected Then
        Return _dalClient.Client.RemoteEndPoint
      End If
      Return Nothing
    End Get
  End Property

  Public ReadOnly Property AuthenticatedUser() As ZalnevelPrincipal
    Get
      If IsLoggedOn Then
        Return _currentUser
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property IsLoggedOn() As Boolean
    Get
      ' A device session counts as logged on once ProcessDeviceLoginResponse has stored a
      ' username; a user session needs an authenticated principal.
      If _loggedOnAsDevice Then
        Return Not String.IsNullOrEmpty(_currentUsername)
      Else
        Return _currentUser IsNot Nothing AndAlso _currentUser.Identity.IsAuthenticated
      End If
    End Get
  End Property

  Public ReadOnly Property IsFeatureFlagEnabled(featureKey As String) As Boolean
    Get
      'Initialize FeatureFlag Dictionary
      If _featureFlags Is Nothing Then
        LoadFeatureFlags()
      End If

      'server not compatible with feature flags
      If _featureFlags Is Nothing Then
        Return False
      End If
      'Return the flag if found, else return false.
      If _featureFlags.ContainsKey(featureKey.ToLowerInvariant()) Then
        Return _featureFlags(featureKey.ToLowerInvariant())
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property IsConnected() As Boolean
    Get
      Return _dalClient IsNot Nothing AndAlso _dalClient.Connected
    End Get
  End Property

  Public ReadOnly Property IsRegistered() As Boolean
    Get
      ' A registration that is forced counts as not registered, which is why RegistrationForced is
      ' True both for a forced registration and when none was received.
      Return _zalnevelRegistration IsNot Nothing AndAlso Not _zalnevelRegistration.RegistrationForced
    End Get
  End Property

  Public ReadOnly Property NextRegistrationDate() As Date
    Get
      If IsRegistered Then
        ' Registration dates fall back to Date.MinValue whenever IsRegistered is False.
        Return _zalnevelRegistration.NextRegistrationDate
      End If
      Return Date.MinValue
    End Get
  End Property

  Public ReadOnly Property ForceRegistrationDate() As Date
    Get
      If IsRegistered Then
        Return _zalnevelRegistration.ForcedRegistrationDate
      End If
      Return Date.MinValue
    End Get
  End Property

  Public ReadOnly Property RegistrationWarning() As Boolean
    Get
      Return IsRegistered AndAlso _
          _zalnevelRegistration.RegistrationWarning
    End Get
  End Property

  Public ReadOnly Property RegistrationForced() As Boolean
    Get
      Return Not IsRegistered OrElse _
          _zalnevelRegistration.RegistrationForced
    End Get
  End Property

  Public ReadOnly Property IsRegisteredPrimary() As Boolean
    Get
      Return IsRegistered AndAlso _
          _zalnevelRegistration.IsPrimaryRegistration
    End Get
  End Property

  Public ReadOnly Property IsRegisteredSecondary() As Boolean
    Get
      Return IsRegistered AndAlso _
          Not _zalnevelRegistration.IsPrimaryRegistration
    End Get
  End Property

  Public ReadOnly Property IsDisconnecting() As Boolean
    Get
      Return _disconnecting
    End Get
  End Property

  Public ReadOnly Property HasDatabaseFailoverPartner() As Boolean
    Get
      ' Parses the current connection string, which is empty before logon and after Disconnect, so
      ' the answer is False then.
      If String.IsNullOrEmpty(_connectionString) Then
        Return False
      Else
        Dim builder As SqlConnectionStringBuilder = New SqlConnectionStringBuilder(_connectionString)
        Return Not String.IsNullOrEmpty(builder.FailoverPartner)
      End If
    End Get
  End Property

  Public ReadOnly Property HasScreenLocked() As Boolean
    Get
      Return (Not String.IsNullOrEmpty(_lockedScreenName)) AndAlso _
              _lockedTargetId <> Int32.MinValue
    End Get
  End Property

  Public ReadOnly Property ForceFormClose() As Boolean
    Get
      ' True while a disconnect is in progress, or while a lock is held whose reply was not
      ' granted.
      Return Me.IsDisconnecting OrElse (Me._hasLock AndAlso Not Me._lockRequestResponse.Granted)
    End Get
  End Property

  Public ReadOnly Property DatabaseAndServerVersionsAreCompatible() As Boolean
    Get
      ' Compatibility needs matching major and minor numbers only: database 10.2.5 with server
      ' 10.2.9 passes, 10.3.0 with 10.2.9 fails; a missing database version fails.
      If _zalnevelLicense.DatabaseVersion Is Nothing Then
        Return False
      Else
        Return _zalnevelLicense.DatabaseVersion.Major = _zalnevelLicense.ServerVersion.Major AndAlso _
            _zalnevelLicense.DatabaseVersion.Minor = _zalnevelLicense.ServerVersion.Minor
      End If
    End Get
  End Property

  Public ReadOnly Property DatabaseServerVersionDescription() As String
    Get
      Return _zalnevelLicense.DatabaseServerVersionDescription
    End Get
  End Property

  Public ReadOnly Property IsDatabaseOurInstall() As Boolean
    Get
      Return _zalnevelLicense.DatabaseServerIsOurInstall
    End Get
  End Property

  Public ReadOnly Property ForcePasswordChange() As Boolean
    Get
      If _currentUser IsNot Nothing Then
        ' More than 90 days since PasswordLastChanged forces a change regardless of the flag, so a
        ' password changed 91 days ago reports True. Otherwise the flag set by Logon and cleared
        ' after a successful ChangePassword decides.
        Dim daysSinceLastPasswordChange As Double = Date.Now.Subtract(CType(_currentUser.Identity, ZalnevelIdentity).PasswordLastChanged).TotalDays
        If daysSinceLastPasswordChange > 90.0 Then
          Return True
        End If
      End If
      Return _forcePasswordChange
    End Get
  End Property

#End Region

#Region " Public Methods "

  ''' <summary>
  ''' Reads PCLSAddress and PCLSPort from the configuration of Zalnevel.exe. The Finally fills
  ''' defaults even when reading the configuration throws, though the exception still propagates: an
  ''' empty host becomes the machine name, and a port below 1 becomes DefaultServerPort.
  ''' </summary>
  Public Sub LoadZalnevelLicensingConfiguration()
    _dalHostAddress = String.Empty
    _dalPort = DefaultServerPort
    Try
      Dim zalnevelConfiguration As Configuration = GetZalnevelConfig()
      Dim hostKeyValue As KeyValueConfigurationElement = zalnevelConfiguration.AppSettings.Settings("PCLSAddress")
      Dim portKeyValue As KeyValueConfigurationElement = zalnevelConfiguration.AppSettings.Settings("PCLSPort")
      If hostKeyValue IsNot Nothing Then
        _dalHostAddress = hostKeyValue.Value
      End If
      If portKeyValue IsNot Nothing Then
        ' Integer.TryParse writes 0 into _dalPort on failure, so a value such as "abc" must be
        ' replaced by the default here.
        If Not Integer.TryParse(portKeyValue.Value, _dalPort) Then
          _dalPort = DefaultServerPort
        End If
      End If
    Finally
      If String.IsNullOrEmpty(_dalHostAddress) Then
        _dalHostAddress = Environment.MachineName
      End If
      If _dalPort < 1 Then
        _dalPort = DefaultServerPort
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Uses Zalnevel.exe in the current working directory when it exists there; otherwise the path
  ''' becomes Zalnevel\Client\Zalnevel.exe under Program Files. OpenExeConfiguration then opens the
  ''' .config file that belongs to that executable.
  ''' </summary>
  Private Function GetZalnevelConfig() As Configuration
    Dim startupDirectory As String = Directory.GetCurrentDirectory()
    Dim zalnevelPath As String = Path.Combine(startupDirectory, "Zalnevel.exe")
    If Not File.Exists(zalnevelPath) Then
      Dim activePath As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
      activePath = Path.Combine(activePath, "Zalnevel\Client")
      If Not zalnevelPath.StartsWith(activePath) Then
        zalnevelPath = Path.Combine(activePath, "Zalnevel.exe")
      End If
    End If

    Return System.Configuration.ConfigurationManager.OpenExeConfiguration(zalnevelPath)
  End Function

  ''' <summary>
  ''' Returns True at once when already connected. Otherwise it builds a new socket with the
  ''' configured timeouts, wraps it in a dispatcher that routes unsolicited messages to
  ''' ProcessResponseEventCallback, and sends the Connect handshake. It returns True only when a
  ''' server banner is known afterwards, and then records database id changes.
  ''' </summary>
  Public Function Connect() As Boolean
    If IsConnected Then
      Return True
    End If
    _currentUser = Nothing
    _dalClient = New TcpClient
    _dalClient.ExclusiveAddressUse = True
    _dalClient.NoDelay = True
    _dalClient.ReceiveTimeout = Constants.NetworkReceiveTimeout
    _dalClient.SendTimeout = Constants.NetworkSendTimeout
    ' A failure to reach the host throws here, before any dispatcher exists, and leaves the new
    ' TcpClient in _dalClient.
    _dalClient.Connect(_dalHostAddress, _dalPort)
    _dispatcher = New MessageDispatcher(_dalClient, AddressOf ProcessResponseEventCallback)
    Try 'a failed connect closes the connection and its dispatcher before the error goes on
      Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.Connect, "2"), True)
      ProcessConnectResponse(response)
    Catch
      Disconnect()
      Throw
    End Try
    If Not String.IsNullOrEmpty(_serverBanner) Then
      LogDatabaseIdChanges()
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Logs out while the dispatcher is still open, then shuts down the dispatcher and socket,
  ''' swallowing errors from any step. The Finally resets the user, dispatcher, socket and
  ''' connection strings; the license, registration, banner and school fields are kept.
  ''' </summary>
  Private Sub Disconnect()
    Try
      Try
        _disconnecting = True
        If IsLoggedOn Then
          Logout()
        End If
        If _dispatcher IsNot Nothing Then
          _dispatcher.Disconnect()
        End If
        If _dalClient IsNot Nothing Then
          _dalClient.Close()
          _dalClient.Dispose()
        End If
      Catch
      End Try
    Finally
      _currentUser = Nothing
      _dispatcher = Nothing
      _dalClient = Nothing
      _connectionString = String.Empty
      _connectionStringForReporting = String.Empty
      _disconnecting = False
    End Try
  End Sub

  ''' <summary>
  ''' Logs on in two round trips: the first sends username and password and gets back a salt, the
  ''' password is hashed locally with that salt, and the second sends the hash with the Windows
  ''' user, machine name and local time. The reply to the second yields the principal and connection
  ''' strings. When not connected and Connect returns False, it returns without logging on and
  ''' without throwing.
  ''' </summary>
  Public Sub Logon(ByVal username As String, ByVal password As String)

    If String.IsNullOrEmpty(username) Then
      Throw New ArgumentNullException("username")
    ElseIf Not IsConnected Then
      If Not Connect() Then
        Return
      End If
    End If

    ' Drops the previous session's username, forced-change flag and limits before any request goes
    ' out.
    _loggedOnAsDevice = False
    _currentUsername = String.Empty
    _forcePasswordChange = False
    _userLimits.Clear()

    'Send identifier to server
    Dim request As New LogonRequest
    request.Username = username
    request.Password = password
    request.MachineName = Environment.MachineName
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.Login, _
                                                                          SerializeMessageContent(request), _
                                                                          LocalEndPointAddress), True)
    ' A LoginFailed reply becomes UnauthorizedAccessException with the server's text; Error
    ' replies are already thrown as ApplicationException inside SendMessage.
    If response.Type = MessageType.LoginFailed Then
      Throw New UnauthorizedAccessException(response.Content)
    End If

    'Hash the plain text password using the returned salt
    Dim hashedPassword() As Byte = ProcessLoginResponseStepOne(response, password)
    ' Nothing here means the step-one reply did not deserialize or hash;
    ' ProcessLoginResponseStepOne has already raised ErrorEncountered.
    If hashedPassword Is Nothing OrElse hashedPassword.Length = 0 Then
      Throw New ApplicationException("Unexpected hash error at step one")
    End If

    'Send hashed password, username, logged on username, and machine information to server
    request = New LogonRequest
    request.Username = username
    request.PasswordBytes = hashedPassword
    If Not String.IsNullOrEmpty(Environment.UserDomainName) Then
      request.LoggedOnUsername = String.Concat(Environment.UserDomainName, "\")
    End If
    request.LoggedOnUsername &= Environment.UserName
    request.MachineName = Environment.MachineName
    request.MachineDateTime = Date.Now
    response = SendMessage(New GatekeeperMessage(MessageType.LoginStepTwo, SerializeMessageContent(request), LocalEndPointAddress), True)
    If response.Type = MessageType.LoginFailed Then
      Throw New UnauthorizedAccessException(response.Content)
    End If

    'Retrieve connection string and turn into ZalnevelPrincipal
    ProcessLoginResponseStepTwo(response)

    'Let the DLS know who logged on and get new user group limits
    If _currentUser IsNot Nothing AndAlso _currentUser.Identity.IsAuthenticated Then
      _currentUsername = username
      ' A password equal to the username ignoring case, such as "Admin" with "admin", sets the
      ' forced-change flag.
      _forcePasswordChange = String.Equals(username, password, StringComparison.CurrentCultureIgnoreCase)
      ' Limits are read from the database with the connection string ProcessLoginResponseStepTwo
      ' just built.
      _userLimits = UserGroupLimitsCollection.Load(CType(_currentUser.Identity, ZalnevelIdentity).UserGroupTId, ConnectionString)
    End If

  End Sub

  ''' <summary>
  ''' Repeats the two-step exchange with the ReLogin message types but reports failures in a
  ''' ReLoginResponse instead of throwing. It succeeds only when the returned principal has the same
  ''' identity name as the current user, and it does not replace _currentUser or the connection
  ''' strings.
  ''' </summary>
  Public Function ReLogin(ByVal userName As String, ByVal password As String) As ReLoginResponse
    If String.IsNullOrEmpty(userName) Then
      Throw New ArgumentNullException("username")
    ElseIf String.IsNullOrEmpty(password) Then
      Throw New ArgumentNullException("password")
    ElseIf Not IsConnected Then
      If Not Connect() Then
        Return GetReLoginResponse(False, "Unable to Connect to Licensing Server.")
      End If
    End If

    _loggedOnAsDevice = False
    _forcePasswordChange = False

    'Send identifier to server
    Dim request As LogonRequest
    request = New LogonRequest
    request.Username = userName
    request.Password = password
    request.MachineName = Environment.MachineName
    Dim response As GatekeeperMessage
    response = SendMessage(New GatekeeperMessage(MessageType.ReLoginStepOne, _
                                                 SerializeMessageContent(request), _
                                                 LocalEndPointAddress), True)
    If response.Type = MessageType.LoginFailed Then
      Return GetReLoginResponse(False, response.Content)
    End If

    'Hash the plain text password using the returned salt
    Dim hashedPassword() As Byte = ProcessLoginResponseStepOne(response, password)
    If hashedPassword Is Nothing OrElse hashedPassword.Length = 0 Then
      Return GetReLoginResponse(False, "Unexpected hash error at step one.")
    End If

    'Send hashed password, username, logged on username, and machine information to server
    request = New LogonRequest
    request.Username = userName
    request.PasswordBytes = hashedPassword
    If Not String.IsNullOrEmpty(Environment.UserDomainName) Then
      request.LoggedOnUsername = String.Concat(Environment.UserDomainName, "\")
    End If
    request.LoggedOnUsername &= Environment.UserName
    request.MachineName = Environment.MachineName
    request.MachineDateTime = Date.Now
    response = SendMessage(New GatekeeperMessage(MessageType.ReLoginStepTwo, _
                                                 SerializeMessageContent(request), _
                                                 LocalEndPointAddress), True)

    If response.Type = MessageType.LoginFailed Then
      Return GetReLoginResponse(False, response.Content)
    End If

    ' A reply with no content falls through to the generic failure message at the end.
    Dim messageContent() As Byte = response.RawContent
    If messageContent IsNot Nothing AndAlso messageContent.Length > 0 Then
      Dim reloginResponse As LogonResponse = DeserializeMessageContent(Of LogonResponse)(messageContent)
      If _currentUser IsNot Nothing AndAlso _currentUser.Identity.Name = reloginResponse.UserPrincipal.Identity.Name Then 'a reconnect clears the current user
        Return GetReLoginResponse(True, "")
      Else
        'cannot compare Email address -- it is not mandatory.
        Return GetReLoginResponse(False, "Login failed; username and/or password is incorrect.")
      End If
    End If
    Return GetReLoginResponse(False, "Login failed; username and/or password is incorrect.")
  End Function

  Private Function GetReLoginResponse(ByVal isSuccess As Boolean, ByVal errMessage As String) As ReLoginResponse
    Return New ReLoginResponse(isSuccess, errMessage)
  End Function

  ''' <summary>
  ''' Asks the server for its flag list; ProcessFeatureFlagList replaces the empty dictionary only
  ''' when the reply has content that deserializes.
  ''' </summary>
  Private Sub LoadFeatureFlags()
    _featureFlags = New Dictionary(Of String, Boolean)
    'Send identifier to server
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.FeatureFlagList, String.Empty), True)
    ProcessFeatureFlagList(response)
  End Sub

  ''' <summary>
  ''' Reloads limits from the database without contacting the licensing server; does nothing unless
  ''' a user principal is authenticated.
  ''' </summary>
  Public Sub RefreshUserGroupLimits()
    If _currentUser IsNot Nothing AndAlso _currentUser.Identity.IsAuthenticated Then
      _userLimits = UserGroupLimitsCollection.Load(CType(_currentUser.Identity, ZalnevelIdentity).UserGroupTId, ConnectionString)
    End If
  End Sub

  ''' <summary>
  ''' Logs on in a single round trip, with the device id as username and the description sent in the
  ''' password field. The reply is parsed before its type is checked, and _loggedOnAsDevice becomes
  ''' True last, so IsLoggedOn switches to the username rule only after success.
  ''' </summary>
  Public Sub LogonAsDevice(ByVal deviceId As String, ByVal description As String)
    If String.IsNullOrEmpty(deviceId) Then
      Throw New ArgumentNullException("deviceId")
    ElseIf Not IsConnected Then
      If Not Connect() Then
        Return
      End If
    End If

    _loggedOnAsDevice = False
    _currentUsername = String.Empty
    _forcePasswordChange = False
    _userLimits.Clear()


    'Send identifier to server
    Dim request As New LogonRequest
    request.Username = deviceId
    request.Password = description
    If Not String.IsNullOrEmpty(Environment.UserDomainName) Then
      request.LoggedOnUsername = Environment.UserDomainName & "\"
    End If
    request.LoggedOnUsername &= Environment.UserName
    request.MachineName = Environment.MachineName
    request.MachineDateTime = Date.Now
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.LoginDevice, _
                                                                          SerializeMessageContent(request), _
                                                                          LocalEndPointAddress), True)
    ProcessDeviceLoginResponse(response)
    If response.Type = MessageType.LoginFailed Then
      Throw New UnauthorizedAccessException(response.Content)
    End If

    _loggedOnAsDevice = True
  End Sub

  ''' <summary>
  ''' Sends Logout without waiting for a reply; the Finally clears the local session even when
  ''' sending fails.
  ''' </summary>
  Public Sub Logout()
    Try
      If IsConnected Then
        SendMessage(New GatekeeperMessage(MessageType.Logout, String.Empty))
      End If
    Finally
      _currentUsername = String.Empty
      _currentUser = Nothing
      _userLimits.Clear()
    End Try
  End Sub

  ''' <summary>
  ''' Checks the caller is an authenticated user and that both passwords are given and differ, then
  ''' hands over to the private overload with the current user's id.
  ''' </summary>
  Public Function ChangePassword(ByVal oldPassword As String, ByVal newPassword As String) As Boolean
    If _currentUser Is Nothing OrElse Not _currentUser.Identity.IsAuthenticated Then
      Throw New InvalidOperationException("Not authenticated")
    ElseIf String.IsNullOrEmpty(oldPassword) Then
      Throw New ArgumentNullException("oldPassword")
    ElseIf String.IsNullOrEmpty(newPassword) Then
      Throw New ArgumentNullException("newPassword")
    ElseIf oldPassword = newPassword Then
      Throw New ArgumentException("Old and new passwords cannot be the same")
    End If
    Return ChangePassword(CType(_currentUser.Identity, ZalnevelIdentity).ZalnevelUserId, _
                          oldPassword, _
                          newPassword)
  End Function

  ''' <summary>
  ''' Sends the password as plain message content and replaces the registration object from the
  ''' reply.
  ''' </summary>
  Public Sub RegisterZalnevel(ByVal password As String)
    If String.IsNullOrEmpty("password") Then
      Throw New ArgumentNullException("password")
    End If
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.Register, _
                                                                          password, _
                                                                          LocalEndPointAddress), True)
    ProcessRegistrationUpdate(response)
    If response.Type = MessageType.Error Then
      Throw New InvalidOperationException(response.Content)
    End If
  End Sub

  ''' <summary>
  ''' Resets a password with an emailed or texted verification code: the message carries username,
  ''' machine name, a fresh salt, the hash of the lower-cased username with that salt, and the code.
  ''' It returns False without sending when a user is logged on, and otherwise returns the server's
  ''' answer from the first reply byte.
  ''' </summary>
  Public Function ResetPassword(ByVal username As String, ByVal verificationCode As String) As Boolean
    If String.IsNullOrEmpty(username) Then
      Throw New ArgumentNullException("username")
    ElseIf String.IsNullOrEmpty(verificationCode) Then
      Throw New ArgumentNullException("verificationCode")
    End If

    Dim hash As SaltAndHash = HashStringWithNewSalt(username.ToLower())

    If IsLoggedOn Then 'must be logged out before reseting password with verficationcode
      Return False
    End If

    _passwordChanged = False
    'salt_bytes -> hash_bytes -> code number
    Dim messageContent As ArrayList = New ArrayList(5)
    messageContent.Add(username)
    messageContent.Add(Environment.MachineName)
    messageContent.Add(hash.SaltBytes)
    messageContent.Add(hash.HashBytes)
    messageContent.Add(verificationCode)

    Dim resetPasswordMessage As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.ResetPassword,
                                                                SerializeMessageContent(messageContent),
                                                                LocalEndPointAddress), True)
    ProcessResetPassword(resetPasswordMessage)
    If _passwordChanged Then
      _passwordChanged = False
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Same request as the verification-code overload with only the first four elements, so the
  ''' server receives no code.
  ''' </summary>
  Public Function ResetPassword(ByVal username As String) As Boolean
    If String.IsNullOrEmpty(username) Then
      Throw New ArgumentNullException("username")
    End If

    If IsLoggedOn Then 'must be logged out before reseting password with no variables
      Return False
    End If

    Dim hash As SaltAndHash = HashStringWithNewSalt(username.ToLower())

    _passwordChanged = False
    Dim messageContent As ArrayList = New ArrayList(4)
    messageContent.Add(username)
    messageContent.Add(Environment.MachineName)
    messageContent.Add(hash.SaltBytes)
    messageContent.Add(hash.HashBytes)
    Dim resetPasswordMessage As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.ResetPassword,
                                                                SerializeMessageContent(messageContent),
                                                                LocalEndPointAddress), True)
    ProcessResetPassword(resetPasswordMessage)
    If _passwordChanged Then
      _passwordChanged = False
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Same request with the two security answers appended as the fifth and sixth elements; it
  ''' refuses both device and user sessions.
  ''' </summary>
  Public Function ResetPassword(ByVal username As String, ByVal securityQuestionAnswer1 As String, ByVal securityQuestionAnswer2 As String) As Boolean
    If String.IsNullOrEmpty(username) Then
      Throw New ArgumentNullException("username")
    ElseIf String.IsNullOrEmpty(securityQuestionAnswer1) Then
      Throw New ArgumentNullException("securityQuestionAnswer1")
    ElseIf String.IsNullOrEmpty(securityQuestionAnswer2) Then
      Throw New ArgumentNullException("securityQuestionAnswer2")
    End If

    If _loggedOnAsDevice OrElse IsLoggedOn Then 'must be logged out before resetting password with security questions
      Return False
    End If

    Dim hash As SaltAndHash = HashStringWithNewSalt(username.ToLower())

    _passwordChanged = False
    Dim messageArraylist As ArrayList = New ArrayList(6)
    messageArraylist.Add(username)
    messageArraylist.Add(Environment.MachineName)
    messageArraylist.Add(hash.SaltBytes)
    messageArraylist.Add(hash.HashBytes)
    messageArraylist.Add(securityQuestionAnswer1)
    messageArraylist.Add(securityQuestionAnswer2)

    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.ResetPassword,
                                                               SerializeMessageContent(messageArraylist),
                                                               LocalEndPointAddress), True)
    ProcessResetPassword(response)
    If _passwordChanged Then
      _passwordChanged = False
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Needs a logged-on user session. The password is hashed with the salt stored in the database
  ''' for the current user, so the server can compare it with the stored hash, and the reply is read
  ''' with ProcessResetPassword.
  ''' </summary>
  Public Function UpdateSecurityQuestionsAndAnswers(ByVal password As String, ByVal securityQuestionId1 As Integer, ByVal securityQuestionAnswer1 As String, ByVal securityQuestionId2 As Integer, ByVal securityQuestionAnswer2 As String) As Boolean
    If String.IsNullOrEmpty(password) Then
      Throw New ArgumentNullException("password")
    ElseIf securityQuestionId1 < 0 Then
      Throw New ArgumentOutOfRangeException("securityQuestionId1")
    ElseIf String.IsNullOrEmpty(securityQuestionAnswer1) Then
      Throw New ArgumentNullException("securityQuestionAnswer1")
    ElseIf securityQuestionId2 < 0 Then
      Throw New ArgumentOutOfRangeException("securityQuestionId2")
    ElseIf String.IsNullOrEmpty(securityQuestionAnswer2) Then
      Throw New ArgumentNullException("securityQuestionAnswer2")
    End If

    If _loggedOnAsDevice OrElse Not IsLoggedOn Then 'must be logged on before updating security questions
      Return False
    End If

    _passwordChanged = False

    Dim userInfo As ZalnevelUserInfo = GetZalnevelUserInfo(_currentUsername)
    Dim hash As SaltAndHash = HashPasswordWithExistingSalt(userInfo.CurrentPasswordSalt, password)

    Dim messageArraylist As ArrayList = New ArrayList
    messageArraylist.Add(_currentUsername)
    messageArraylist.Add(Environment.MachineName)
    messageArraylist.Add(hash.HashBytes)
    messageArraylist.Add(securityQuestionId1)
    messageArraylist.Add(securityQuestionAnswer1)
    messageArraylist.Add(securityQuestionId2)
    messageArraylist.Add(securityQuestionAnswer2)

    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.UpdateSecurityQuestionsAndAnswers,
                                                               SerializeMessageContent(messageArraylist),
                                                               LocalEndPointAddress), True)
    ProcessResetPassword(response)
    If _passwordChanged Then
      _passwordChanged = False
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Sends a GetSchoolLicense request and returns the string the reply deserializes to.
  ''' </summary>
  Public Function GetIKN() As String
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.GetSchoolLicense, String.Empty, LocalEndPointAddress), True)
    Return ProcessServerIKNResponse(response)
  End Function


  ''' <summary>
  ''' This method and the ones below follow one pattern: check the argument, send it serialized with
  ''' the local address, wait, and deserialize the reply directly into the return type. A reply that
  ''' lacks content or holds another type fails in DeserializeMessageContent.
  ''' </summary>
  Public Function DeleteResetCode(ByVal userName As String) As Boolean
    If String.IsNullOrEmpty(userName) Then
      Throw New ArgumentOutOfRangeException("userName")
    End If

    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.DeleteResetCode, SerializeMessageContent(userName), LocalEndPointAddress), True)
    Return ProcessDeleteResetCodeResponse(response)
  End Function

  Public Function GetResetCode(ByVal userName As String) As ArrayList
    If String.IsNullOrEmpty(userName) Then
      Throw New ArgumentOutOfRangeException("userName")
    End If

    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.GetResetCode, SerializeMessageContent(userName), LocalEndPointAddress), True)
    Return ProcessGetResetCodeResponse(response)
  End Function

  Public Function GetOptionsDefaultValueByDescription(ByVal description As String) As String
    If String.IsNullOrEmpty(description) Then
      Throw New ArgumentOutOfRangeException("description")
    End If

    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.GetOptionsDefaultValueByDescription, SerializeMessageContent(description), LocalEndPointAddress), True)
    Return ProcessOptionsDefaultValueResponse(response)
  End Function

  Public Function GetLastLoggedInSchoolName(ByVal zalnevelUserId As Integer) As String
    If zalnevelUserId < 1 Then
      Throw New ArgumentOutOfRangeException("zalnevelUserId")
    End If

    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.GetLastLoggedInSchoolName, SerializeMessageContent(zalnevelUserId), LocalEndPointAddress), True)
    Return ProcessLastLoggedInSchoolNameResponse(response)
  End Function

  ''' <summary>
  ''' serverTime may be at most one day in the past: a date two days before today throws, yesterday
  ''' is accepted.
  ''' </summary>
  Public Function SaveResetCode(ByVal zalnevelUserId As Integer, ByVal salt As String, ByVal encryptedPassword As String, ByVal serverTime As Date) As Boolean
    If zalnevelUserId < 1 Then
      Throw New ArgumentOutOfRangeException("zalnevelUserId")
    ElseIf String.IsNullOrEmpty(salt) Then
      Throw New ArgumentOutOfRangeException("salt")
    ElseIf String.IsNullOrEmpty(encryptedPassword) Then
      Throw New ArgumentOutOfRangeException("encryptedPassword")
    ElseIf serverTime.Date < DateAndTime.Today.Date.AddDays(-1) Then
      Throw New ArgumentOutOfRangeException("serverTime")
    End If

    Dim messageArraylist As ArrayList = New ArrayList
    messageArraylist.Add(zalnevelUserId)
    messageArraylist.Add(salt)
    messageArraylist.Add(encryptedPassword)
    messageArraylist.Add(serverTime)

    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.InsertResetCode, SerializeMessageContent(messageArraylist), LocalEndPointAddress), True)
    Return ProcessResetCodeResponse(response)
  End Function

  Public Function GetServerTime() As Date
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.GetServerTime, String.Empty, LocalEndPointAddress), True)
    Return ProcessGetServerTime(response)
  End Function

  Public Function GetZalnevelUserId(ByVal userName As String) As Integer
    If String.IsNullOrEmpty(userName) Then
      Throw New ArgumentOutOfRangeException("userName")
    End If
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.GetZalnevelUserId, SerializeMessageContent(userName), LocalEndPointAddress), True)
    Return ProcessZalnevelUserId(response)
  End Function

  Public Function GetDestinations(ByVal userName As String) As List(Of PasswordResetInfo)
    If String.IsNullOrEmpty(userName) Then
      Throw New ArgumentOutOfRangeException("userName")
    End If
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.GetDestinations, SerializeMessageContent(userName), LocalEndPointAddress), True)
    Return ProcessResetDestinations(response)
  End Function

  Public Function HasResetCode(ByVal userName As String) As Boolean
    If String.IsNullOrEmpty(userName) Then
      Throw New ArgumentOutOfRangeException("userName")
    End If
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.HasResetCode, SerializeMessageContent(userName), LocalEndPointAddress), True)
    Return ProcessHasResetCode(response)
  End Function

  ''' <summary>
  ''' ClientPasswordHash creates the salt. The salt and hash arrays are cloned before ClearBytes is
  ''' called on the hasher, so the returned pair holds copies independent of what ClearBytes does.
  ''' </summary>
  Private Function HashStringWithNewSalt(ByVal plainTextToHash As String) As SaltAndHash
    Dim passwordHash As ClientPasswordHash = New ClientPasswordHash(plainTextToHash)

    Dim result As SaltAndHash = New SaltAndHash(CType(passwordHash.SaltBytes.Clone(), Byte()), CType(passwordHash.HashBytes.Clone(), Byte()))
    passwordHash.ClearBytes()
    Return result
  End Function

  Private Function HashPasswordWithExistingSalt(ByVal salt() As Byte, ByVal plainTextPassword As String) As SaltAndHash
    Dim clearPasswordHash As ClientPasswordHash = New ClientPasswordHash()

    Dim result As SaltAndHash = New SaltAndHash(salt, clearPasswordHash.HashPassword(salt, plainTextPassword))
    clearPasswordHash.ClearBytes()

    Return result
  End Function

  ''' <summary>
  ''' Resets a user's password by id through the private ChangePassword with no passwords, which
  ''' takes its reset path.
  ''' </summary>
  Public Function ResetPassword(ByVal zalnevelUserId As Integer) As Boolean
    If zalnevelUserId < 0 Then
      Throw New ArgumentOutOfRangeException("zalnevelUserId")
    End If

    Return ChangePassword(zalnevelUserId, Nothing, Nothing)
  End Function

  ''' <summary>
  ''' With both passwords empty it builds a reset request (salt and hash of the lower-cased
  ''' username); with exactly one empty it throws. A normal change sends both plain passwords, the
  ''' old one hashed with the stored salt, the new one with a fresh salt, and a Boolean per
  ''' password-history entry saying whether the new password matches that entry.
  ''' </summary>
  Private Function ChangePassword(ByVal zalnevelUserId As Integer, ByVal oldPassword As String, ByVal newPassword As String) As Boolean
    If zalnevelUserId < 0 Then
      Throw New ArgumentOutOfRangeException("zalnevelUserId")
    ElseIf (String.IsNullOrEmpty(oldPassword) AndAlso _
              Not String.IsNullOrEmpty(newPassword)) OrElse _
            (Not String.IsNullOrEmpty(oldPassword) AndAlso _
              String.IsNullOrEmpty(newPassword)) Then
      Throw New ArgumentException
    End If

    _passwordChanged = False
    Dim messageContent As New ArrayList
    messageContent.Add(zalnevelUserId.ToString)
    messageContent.Add(Environment.MachineName)

    Dim userInfo As ZalnevelUserInfo = GetZalnevelUserInfo(zalnevelUserId)
    Dim hash As SaltAndHash
    If String.IsNullOrEmpty(oldPassword) Then
      'User didn't know his password, information for secret questions answers may be needed
      'Verify the ZalnevelUser and send over user.
      hash = HashStringWithNewSalt(userInfo.ZalnevelUserName.ToLower())
      messageContent.Add(hash.SaltBytes)
      messageContent.Add(hash.HashBytes)
    Else
      'passwords supplied, its a normal change password.
      messageContent.Add(oldPassword)
      messageContent.Add(newPassword)
      ''hash the old password with the 'old' salt.
      hash = HashPasswordWithExistingSalt(userInfo.CurrentPasswordSalt, oldPassword)
      messageContent.Add(hash.HashBytes)
      ''hash the new password with a completely new salt.
      hash = HashStringWithNewSalt(newPassword)
      messageContent.Add(hash.SaltBytes)
      messageContent.Add(hash.HashBytes)

      ' Each history entry keeps its own salt, so the new password is rehashed with it and
      ' compared as Base64; with three history entries three Booleans follow, True where the
      ' password was used before.
      For Each passwordHistory As SaltAndHash In userInfo.PasswordHistory
        'Get the password hash Base64 string using one of those existing salts to compare with current password
        hash = HashPasswordWithExistingSalt(passwordHistory.SaltBytes, newPassword)
        Dim newPasswordHash As String = Convert.ToBase64String(hash.HashBytes)
        Dim vpwHashedInHistory As String = Convert.ToBase64String(passwordHistory.HashBytes)
        messageContent.Add(newPasswordHash.Equals(vpwHashedInHistory, StringComparison.Ordinal))
      Next
    End If

    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.ChangePasswordRequest, SerializeMessageContent(messageContent), LocalEndPointAddress), True)
    ProcessChangePassword(response)
    ' A successful change clears the forced-change flag set at logon.
    If _passwordChanged AndAlso _forcePasswordChange Then
      _forcePasswordChange = False
    End If
    Return _passwordChanged
  End Function

  Public Function UnlockUser(ByVal zalnevelUserId As Integer) As Boolean
    If zalnevelUserId < 0 Then
      Throw New ArgumentOutOfRangeException("zalnevelUserId")
    ElseIf (ServerVersion < New Version("10.2.2.1")) Then
      Return False
    End If

    _userUnlocked = False
    Dim messageContent As New ArrayList
    messageContent.Add(zalnevelUserId.ToString)
    messageContent.Add(Environment.MachineName)
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.UnlockUser, SerializeMessageContent(messageContent), LocalEndPointAddress), True)
    ProcessUnlockUser(response)
    Return _userUnlocked
  End Function

#End Region

#Region " Downloading "

  ''' <summary>
  ''' Returns Nothing when the reply has no content or does not deserialize.
  ''' </summary>
  Public Function GetBackupFileList() As ArrayList
    _backupFileList = Nothing
    Dim response As GatekeeperMessage = _
        SendMessage(New GatekeeperMessage(MessageType.GetBackupFileList, String.Empty), True)
    ProcessBackupList(response)

    Return _backupFileList
  End Function
  ''' <summary>
  ''' Copies the server list into a typed list, which fails if an element is not a FileList, then
  ''' clears the shared list.
  ''' </summary>
  <CLSCompliant(False)>
  Public Function GetListOfClientFiles() As List(Of FileList)
    _serverFileList = Nothing
    Dim response As GatekeeperMessage = _
        SendMessage(New GatekeeperMessage(MessageType.ListOfClientFiles, String.Empty), True)
    ProcessFileListResponse(response)

    Dim result As New List(Of FileList)

    If _serverFileList IsNot Nothing Then
      For Each serverFile As FileList In _serverFileList
        result.Add(serverFile)
      Next
      _serverFileList.Clear()
    End If
    Return result
  End Function

  <CLSCompliant(False)>
  Public Function GetListOfClientFilesThatNeedUpdating() As List(Of FileList)
    _serverFileList = Nothing
    _clientFileChecksums = New Dictionary(Of String, UInteger)
    ' A new event is made on each call, and the checksum thread sets it in its Finally, so the
    ' wait below ends even when hashing fails.
    _clientFilesChecksumEvent = New ManualResetEvent(False)
    ThreadPool.QueueUserWorkItem(AddressOf ClientFileChecksumsThreadProc)

    'Get the list of files from the licensing server
    Dim response As GatekeeperMessage = _
       SendMessage(New GatekeeperMessage(MessageType.ListOfClientFiles, String.Empty), True)
    ProcessFileListResponse(response)

    'This is a hack for now as we pass the WindowsTX files the version of .Net they expect which causes problems.
    Dim dontCompareFiles As New List(Of String) From {
      "mySpellCheckSettings.xml",
      "CustomDictionary.dic",
      "culture.txt",
      "tx14.dll",
      "tx14_bmp.flt",
      "tx14_css.dll",
      "tx14_doc.dll",
      "tx14_dox.dll",
      "tx14_gif.flt",
      "tx14_htm.dll",
      "tx14_ic.dll",
      "tx14_ic.ini",
      "tx14_jpg.flt",
      "tx14_pdf.dll",
      "tx14_png.flt",
      "tx14_rtf.dll",
      "tx14_tif.flt",
      "tx14_tls.dll",
      "tx14_wmf.flt",
      "tx14_wnd.dll",
      "tx14_xml.dll"
      }

    Dim installationId8 As String = String.Empty
    Try
      ' An installation id "ABCDEF12-3456-..." becomes "ABCDEF12"; an id shorter than eight
      ' characters after removing dashes throws, is caught, and leaves the string empty.
      installationId8 = _zalnevelLicense.InstallationId.Replace("-", "").Substring(0, 8)
    Catch
      'just in case of short or invalid key
    End Try

    'Get a list of local files that need updating
    Dim result As New List(Of FileList)

    If _serverFileList IsNot Nothing Then
      'If our checksum thread is still running, wait for it to complete
      _clientFilesChecksumEvent.WaitOne()

      'Determine if our client has any file checksums (did the thread succeed or are we running on linux?)
      Dim localFileListEmpty As Boolean = _clientFileChecksums Is Nothing OrElse _clientFileChecksums.Count = 0

      'For each file that is on the server, 
      'does it exist on the client and if so do the checksums match?
      For Each serverFile As FileList In _serverFileList
        Dim fileOut As Boolean = False
        ' ".\ClientInstall\Reports\X.dll.zip" becomes ".\Reports\X.dll" after this line and the
        ' .zip trim below. ".\ClientInstallCenterSpecific\ABCDEF12\Logo.png" is not changed by
        ' this first Replace and becomes ".\Logo.png" through the next one.
        Dim clientFilename As String = _
            serverFile.Filename.Replace(".\ClientInstall\", ".\")
        If clientFilename.Contains("CenterSpecific") Then
          clientFilename = clientFilename.Replace(String.Format(".\ClientInstallCenterSpecific\{0}\", installationId8), ".\")
        End If

        If clientFilename.EndsWith(".zip") Then
          clientFilename = clientFilename.Substring(0, clientFilename.Length - 4)
        End If
        If clientFilename.Contains("\") Then
          'Does the directory even exist on the client?
          fileOut = Not Directory.Exists(Path.GetDirectoryName(clientFilename))
        End If
        If fileOut = False Then
          ' Without checksums from the thread, each present file is hashed here one at a time.
          If localFileListEmpty Then
            'just see if the file is there
            If Not File.Exists(clientFilename) Then
              'We are not getting a list of client checksums and the file isn't there
              fileOut = True
            Else
              'if we get to here we have no client crcs available.
              fileOut = (serverFile.Checksum <> DownloadHelper.CalculateFileHash(clientFilename) AndAlso
                                                                         Not dontCompareFiles.Contains(Path.GetFileName(clientFilename)))
            End If
          ElseIf Not _clientFileChecksums.ContainsKey(clientFilename) Then
            'File is on our local client, but we didn't get a crc of it. 
            fileOut = True
          Else
            'File is on our local client computer, but has a different checksum
            fileOut = (serverFile.Checksum <> _clientFileChecksums(clientFilename) AndAlso
                                                                       Not dontCompareFiles.Contains(Path.GetFileName(clientFilename)))
          End If
        End If
        If fileOut Then
          result.Add(serverFile)
        End If
      Next
      ' Runs before the list is cleared because ServerListContainsClientFile reads
      ' _serverFileList.
      CleanupClientDirectory()
      _serverFileList.Clear()
    End If

    'Sort our result by precedence specified by CriticalFiles
    result.Sort(AddressOf FileListPrecedenceCompare)
    Return result
  End Function

  ''' <summary>
  ''' Trims a trailing backslash so relative paths computed from the base directory match the
  ''' server's names. Errors are swallowed, leaving whatever checksums were collected, and the event
  ''' is set in any case.
  ''' </summary>
  Private Sub ClientFileChecksumsThreadProc(ByVal state As Object)
    Try
      Dim localDirectory As String = My.Application.Info.DirectoryPath

      'Need to trim off the trailing \ in order to properly calculate relative path and
      'calculate the checksum that the server has reported.
      If localDirectory.EndsWith("\") Then
        localDirectory = localDirectory.TrimEnd("\"c)
      End If

      DownloadHelper.ProcessFileHashesInDirectory(localDirectory, _clientFileChecksums, localDirectory)
    Catch ex As Exception
    Finally
      If _clientFilesChecksumEvent IsNot Nothing Then
        _clientFilesChecksumEvent.Set()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Orders in three tiers. Paths matching CriticalFiles come first by list index. Then paths
  ''' containing "\Zalnevel." come by number of dot-separated parts, so ".\Zalnevel.A.dll" (4 parts)
  ''' precedes ".\Zalnevel.A.B.dll" (5), with ties broken ordinally. The remaining paths come by
  ''' directory depth, so ".\a.dll" (2 parts) precedes ".\sub\b.dll" (3), again with ordinal ties.
  ''' </summary>
  Private Shared Function FileListPrecedenceCompare(ByVal x As FileList, ByVal y As FileList) As Integer
    Dim xIsCritical As Boolean = False
    Dim xCriticalIndex As Integer = Int32.MinValue
    Dim yIsCritical As Boolean = False
    Dim yCriticalIndex As Integer = Int32.MinValue
    For i As Integer = 0 To CriticalFiles.Count - 1
      ' Once a path has matched, its flag stays True and later entries are not tested, so the
      ' first matching index is kept.
      If Not xIsCritical Then
        xIsCritical = x.Filename.Contains(CriticalFiles(i))
        If xIsCritical Then
          xCriticalIndex = i
        End If
      End If
      If Not yIsCritical Then
        yIsCritical = y.Filename.Contains(CriticalFiles(i))
        If yIsCritical Then
          yCriticalIndex = i
        End If
      End If
    Next

    If xIsCritical AndAlso yIsCritical Then
      Return xCriticalIndex.CompareTo(yCriticalIndex)
    ElseIf xIsCritical Then
      Return -1
    ElseIf yIsCritical Then
      Return 1
    End If

    Dim xIsPrimarySource As Boolean = x.Filename.Contains("\Zalnevel.")
    Dim yIsPrimarySource As Boolean = y.Filename.Contains("\Zalnevel.")

    If xIsPrimarySource AndAlso yIsPrimarySource Then
      Dim xDots As Integer = x.Filename.Split("."c).Length
      Dim yDots As Integer = y.Filename.Split("."c).Length
      If xDots = yDots Then
        Return String.Compare(x.Filename, y.Filename, StringComparison.Ordinal)
      Else
        Return xDots.CompareTo(yDots)
      End If
    ElseIf xIsPrimarySource Then
      Return -1
    ElseIf yIsPrimarySource Then
      Return 1
    End If

    Dim xDirectories As Integer = x.Filename.Split("\"c).Length
    Dim yDirectories As Integer = y.Filename.Split("\"c).Length
    If xDirectories = yDirectories Then
      Return String.Compare(x.Filename, y.Filename, StringComparison.Ordinal)
    Else
      Return xDirectories.CompareTo(yDirectories)
    End If
  End Function

  ''' <summary>
  ''' Moves local files that the server list does not contain into .\DeleteMe\, keeping their
  ''' relative paths, then removes empty directories. Listing uses the application directory while
  ''' moving uses paths relative to the working directory, so the two must be the same folder. Every
  ''' error is swallowed.
  ''' </summary>
  Private Sub CleanupClientDirectory()

    Try

      ' DeleteMe is emptied at the start of each run; if deleting the folder fails, the files
      ' directly inside are deleted one at a time, and subfolders stay.
      If Directory.Exists(".\DeleteMe\") Then
        Try
          Directory.Delete(".\DeleteMe\", True)
        Catch
        End Try
      End If

      If Not Directory.Exists(".\DeleteMe\") Then
        Directory.CreateDirectory(".\DeleteMe\")
      Else
        'Paranoia.  making sure everything is cleared.
        For Each entry As String In Directory.GetFileSystemEntries(".\DeleteMe\")
          Try
            File.Delete(entry)
          Catch
          End Try
        Next
      End If

      Dim clientBaseDirectory As String = My.Application.Info.DirectoryPath
      Dim clientFileList As New List(Of String)
      ProcessClientFileDirectory(clientBaseDirectory, clientFileList)

      Dim dontDeleteList As New List(Of String)
      dontDeleteList.Add("Zalnevel.exe")
      dontDeleteList.Add("Zalnevel.Licensing.dll")
      dontDeleteList.Add("Zalnevel.UI.Images.dll")
      dontDeleteList.Add("ZalnevelUpdater.exe")
      dontDeleteList.Add("Zalnevel.exe.config")
      dontDeleteList.Add("Ionic.Zip.Reduced.dll")
      dontDeleteList.Add("LicensingErrorLog.txt")

      For Each clientFile As String In clientFileList
        ' Strips the base directory and its separator, so "C:\App\Reports\X.dll" with base
        ' "C:\App" becomes "Reports\X.dll".
        clientFile = clientFile.Remove(0, clientBaseDirectory.Length + 1)
        ' Files kept by name are skipped whether listed plainly or with .zip appended.
        If dontDeleteList.Contains(Path.GetFileName(clientFile)) OrElse dontDeleteList.Contains(Path.GetFileName(clientFile) & ".zip") Then
          Continue For
        End If
        If Not ServerListContainsClientFile(clientFile) Then
          'File is on the local directory, but not on the server list
          Dim deletedFilesFolderName As String = Path.Combine(".\DeleteMe\", clientFile)
          Dim deletedFilesFolderPath As String = Path.GetDirectoryName(deletedFilesFolderName)
          If Not Directory.Exists(deletedFilesFolderPath) Then
            Directory.CreateDirectory(deletedFilesFolderPath)
          End If
          File.Move(clientFile, deletedFilesFolderName)
        End If
      Next

      ' DeleteMe is among these directories, so it is removed again when nothing was moved into
      ' it.
      For Each localDirectory As String In Directory.GetDirectories(".\")
        DeleteDirectoryIfEmpty(localDirectory)
      Next

    Catch
    End Try

  End Sub

  ''' <summary>
  ''' Recurses into subdirectories first so a tree made only of empty folders disappears bottom-up;
  ''' any path containing "SpellCheck" is skipped together with its subtree.
  ''' </summary>
  Private Shared Sub DeleteDirectoryIfEmpty(ByVal directoryToCleanup As String)
    'this is preventing files in the spell check folder being deleted.
    If directoryToCleanup.Contains("SpellCheck") Then
      Exit Sub
    End If

    'is the directory empty?
    For Each subDirectory As String In Directory.GetDirectories(directoryToCleanup)
      DeleteDirectoryIfEmpty(subDirectory)
    Next
    If Directory.GetFiles(directoryToCleanup).Length = 0 AndAlso _
       Directory.GetDirectories(directoryToCleanup).Length = 0 Then
      Try
        Directory.Delete(directoryToCleanup, True)
      Catch
      End Try
    End If
  End Sub

  Private Function ServerListContainsClientFile(ByVal clientFile As String) As Boolean
    ' Config files and the images, SpellCheck, Extras and LogFiles trees count as present on the
    ' server, so they are never moved aside.
    If clientFile.EndsWith(".config") Then
      Return True
    End If

    If clientFile.StartsWith("images\") Then
      Return True
    End If

    If clientFile.StartsWith("SpellCheck\") OrElse clientFile.Contains("SpellCheck\") Then
      Return True
    End If

    If clientFile.StartsWith("Extras\") OrElse clientFile.Contains("Extras\") Then
      Return True
    End If

    If clientFile.StartsWith("LogFiles\") OrElse clientFile.Contains("LogFiles\") Then
      Return True
    End If


    ' Matching is by suffix, so client "Reports\X.dll" matches server
    ' ".\ClientInstall\Reports\X.dll" or its .zip form.
    For Each serverFile As FileList In _serverFileList
      If serverFile.Filename.EndsWith(clientFile) OrElse serverFile.Filename.EndsWith(clientFile & ".zip") Then
        'The server file matches the client file
        Return True
      End If
    Next
    'The file list sent back from the server doesn't contain the file name passed in.
    Return False
  End Function

  ''' <summary>
  ''' Walks depth first and adds full paths, listing a folder's subfolders before its own files.
  ''' </summary>
  Private Shared Sub ProcessClientFileDirectory(ByVal directoryToProcess As String, _
                                                 ByVal fileList As ICollection(Of String))
    For Each subDirectory As String In Directory.GetDirectories(directoryToProcess)
      ProcessClientFileDirectory(subDirectory, fileList)
    Next
    For Each filePath As String In Directory.GetFiles(directoryToProcess)
      fileList.Add(filePath)
    Next
  End Sub

  ''' <summary>
  ''' The reply content is the path of the received file; a .zip under ClientInstall is extracted
  ''' into its own folder, overwriting existing files, and then deleted.
  ''' </summary>
  Public Sub DownloadServerBasedClientInstallFile(ByVal filename As String)
    'File is in the path specified by user in ClientInstall
    If String.IsNullOrEmpty(filename) Then
      Throw New ArgumentNullException("filename")
    End If
    Dim response As GatekeeperMessage = _
        SendMessage(New GatekeeperMessage(MessageType.DownloadFileRequest, _
                                          filename), True)
    ProcessFileResponse(response)
  End Sub

  ''' <summary>
  ''' FileTransfer.TargetDirectory is set for the duration of the request and emptied afterwards;
  ''' the returned path is the one ProcessDownloadedDatabaseBackup read from the reply, and an empty
  ''' reply content throws there.
  ''' </summary>
  Public Function DownloadDatabaseBackupFile(ByVal filename As String, ByVal targetFilePath As String) As String
    If String.IsNullOrEmpty(filename) Then
      Throw New ArgumentNullException("filename")
    ElseIf String.IsNullOrEmpty(targetFilePath) Then
      Throw New ArgumentNullException("targetFilePath")
    End If

    _downloadedDatabaseBackupFile = String.Empty
    FileTransfer.TargetDirectory = targetFilePath

    Dim response As GatekeeperMessage = _
        SendMessage(New GatekeeperMessage(MessageType.DownloadDatabaseBackup, filename), True)
    ProcessDownloadedDatabaseBackup(response)

    Dim filePath As String = _downloadedDatabaseBackupFile
    _downloadedDatabaseBackupFile = String.Empty
    FileTransfer.TargetDirectory = String.Empty

    Return filePath
  End Function

#End Region

#Region " Uploading "

  ''' <summary>
  ''' Only the file path goes into the message; an Error reply throws.
  ''' </summary>
  Public Sub UploadDatabaseBackupFile(ByVal filename As String)
    If Not File.Exists(filename) Then
      Throw New FileNotFoundException("Database backup file not found", filename)
    End If

    Dim response As GatekeeperMessage = _
        SendMessage(New GatekeeperMessage(MessageType.UploadDatabaseBackup, filename), True)
    If response.Type = MessageType.Error Then
      Throw New ApplicationException(response.Content)
    End If
  End Sub

  ''' <summary>
  ''' Progress events are switched on for this upload alone; the Finally switches them off even when
  ''' the server reports an error.
  ''' </summary>
  Public Sub UploadClientUpdate(ByVal filename As String)
    If String.IsNullOrEmpty(filename) Then
      Throw New ArgumentNullException("filename")
    ElseIf Not File.Exists(filename) Then
      Throw New FileNotFoundException("Client update file not found", filename)
    End If

    Try
      RaiseFileTransferProgressEvents = True
      Dim response As GatekeeperMessage = _
          SendMessage(New GatekeeperMessage(MessageType.UploadClientUpdate, filename), True)
      If response.Type = MessageType.Error Then
        Throw New ApplicationException(response.Content)
      End If
    Finally
      RaiseFileTransferProgressEvents = False
    End Try
  End Sub

  Public Sub NotifyServerUpdateUploadComplete()
    Dim response As GatekeeperMessage = _
      SendMessage(New GatekeeperMessage(MessageType.NotifyClientUpdateUploaded, String.Empty), True)
    If response.Type = MessageType.Error Then
      Throw New ApplicationException(response.Content)
    End If
  End Sub

#End Region

#Region " CheckIn/CheckOut/TimeClock "

  ''' <summary>
  ''' Returns Nothing when the reply is empty; a reply that does not deserialize raises
  ''' ErrorEncountered and also yields Nothing.
  ''' </summary>
  Public Function GetLoggedOnUserList() As ArrayList

    Dim result As ArrayList = Nothing
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.WhoIsOnline, String.Empty), True)
    Dim serializedMessageContent() As Byte = response.RawContent
    If serializedMessageContent IsNot Nothing AndAlso serializedMessageContent.Length > 0 Then
      Try
        result = DeserializeMessageContent(Of ArrayList)(serializedMessageContent)
      Catch ex As Exception
        RaiseEvent ErrorEncountered(New SerializationException("Unexpected error deserializing logged on user list response", ex))
      End Try
    End If

    Return result
  End Function

#End Region

#Region " Global Settings "

  ''' <summary>
  ''' Forgets any earlier lock locally, asks the server for a lock on the screen and target
  ''' (targetId -1 is allowed), and records name and id only when the reply grants it, since
  ''' UnlockScreen sends those back.
  ''' </summary>
  Public Function LockScreen(ByVal screenName As String, ByVal targetId As Integer) As LockScreenResponse
    If String.IsNullOrEmpty(screenName) Then
      Throw New ArgumentNullException("screenName")
    ElseIf targetId < -1 Then
      Throw New ArgumentOutOfRangeException("targetId")
    End If

    _hasLock = False
    _lockRequestResponse = Nothing
    _lockedScreenName = Nothing
    _lockedTargetId = Int32.MinValue

    Dim lockRequest As New LockScreenRequest
    lockRequest.ScreenName = screenName
    lockRequest.TargetId = targetId

    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.LockRequest, _
                                                                SerializeMessageContent(lockRequest)), True)
    ProcessScreenLockResponse(response)
    _hasLock = _lockRequestResponse.Granted
    If _hasLock Then
      _lockedScreenName = lockRequest.ScreenName
      _lockedTargetId = lockRequest.TargetId
    End If
    Return _lockRequestResponse
  End Function

  ''' <summary>
  ''' Positive ids go to the server as BitConverter bytes and are kept only when the reply is not an
  ''' Error. An id of 0 or less sets -1 without contacting the server, which makes the Licensed*
  ''' properties use organization flags.
  ''' </summary>
  Public Sub ChangeSchool(ByVal schoolIdToChangeTo As Integer)
    If schoolIdToChangeTo > 0 Then
      Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.SchoolChanged, _
                                                                            BitConverter.GetBytes(schoolIdToChangeTo)), True)
      ProcessSchoolChange(response)
      If response.Type <> MessageType.Error Then
        _schoolId = schoolIdToChangeTo
      End If
    Else
      _schoolId = -1
    End If

  End Sub

  ''' <summary>
  ''' Returns an empty string unless the reply is of type CodeNumber with content.
  ''' </summary>
  Public Function GetRegistrationCodeNumber() As String
    Dim result As String = String.Empty
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.CodeNumber, String.Empty), True)
    If response.Type = MessageType.CodeNumber Then
      result = response.Content
      If String.IsNullOrEmpty(result) Then
        result = String.Empty
      End If
    End If
    Return result
  End Function

  Public Function GetSecurityQuestionListAndAnsweredQuestions(ByVal username As String) As SecurityQuestionList
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.SecurityQuestionListAndUserAnsweredQuestions, username), True)
    Return DeserializeMessageContent(Of SecurityQuestionList)(response.RawContent)
  End Function

  ''' <summary>
  ''' Clears the module table first because ProcessSchoolLicenseList adds with Dictionary.Add, which
  ''' would throw on a second call.
  ''' </summary>
  Public Function GetSchoolTokenInformation() As ArrayList
    _licensedModules.Clear()
    _schoolTokenList = Nothing
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.SchoolAndTokenLicense, String.Empty), True)
    ProcessSchoolLicenseList(response)
    Return _schoolTokenList
  End Function

  ''' <summary>
  ''' Sends the release only while a lock is held and the socket is open; the local lock state is
  ''' reset in either case.
  ''' </summary>
  Public Sub UnlockScreen()
    If _hasLock AndAlso IsConnected Then
      Dim unlockRequest As New LockScreenRequest
      unlockRequest.ScreenName = _lockedScreenName
      unlockRequest.TargetId = _lockedTargetId
      SendMessage(New GatekeeperMessage(MessageType.UnlockRequest, SerializeMessageContent(unlockRequest)))
    End If
    _hasLock = False
    _lockRequestResponse = Nothing
    _lockedScreenName = Nothing
    _lockedTargetId = Int32.MinValue
  End Sub


#End Region

#Region " Database Backup/Restore "

  ''' <summary>
  ''' Starts a backup on the server and returns the backup file list from its reply, or Nothing when
  ''' the reply is empty or unreadable.
  ''' </summary>
  Public Function BackupDatabase() As ArrayList
    _backupFileList = Nothing
    Dim response As GatekeeperMessage = _
        SendMessage(New GatekeeperMessage(MessageType.BackupDatabase, String.Empty), True)
    ProcessBackupList(response)
    Return _backupFileList
  End Function

  ''' <summary>
  ''' Any non-empty reply content is treated as error text; an empty reply means the restore went
  ''' through.
  ''' </summary>
  Public Sub RestoreDatabase(ByVal backupFileToRestore As String)
    Dim response As GatekeeperMessage = _
        SendMessage(New GatekeeperMessage(MessageType.RestoreDatabase, backupFileToRestore), True)
    If Not String.IsNullOrEmpty(response.Content) Then
      Throw New ApplicationException(response.Content)
    End If
  End Sub

  Public Function RunRepair() As String
    _repairResponse = String.Empty
    Dim response As GatekeeperMessage = _
        SendMessage(New GatekeeperMessage(MessageType.RepairDatabase, String.Empty), True)
    ProcessRepairResponse(response)
    Return _repairResponse
  End Function

#End Region

#Region " Network Integrity "

  ''' <summary>
  ''' Signature matches My.Computer.Network.NetworkAvailabilityChanged. When the network is lost and
  ''' either the licensing server or the database server is not local, it raises Disconnected and
  ''' disconnects; with both servers local the session stays open.
  ''' </summary>
  Public Sub NetworkAvailabilityChanged(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs)

    ' If the network is no longer available and either of our component servers is NOT local (on this machine)...
    If Not e.IsNetworkAvailable AndAlso (Not LicensingServerIsLocal() OrElse Not DatabaseServerIsLocal()) Then
      Try
        ' ...then we must disconnect from the licensing server.
        Me._disconnecting = True
        RaiseEvent Disconnected("Your network connection is no longer available.")
      Catch
        'Eat everything.
      Finally
        Disconnect()
      End Try
    End If

  End Sub

  ''' <summary>
  ''' Host aliases that count as this machine, compared against lower-cased names.
  ''' </summary>
  Private Shared Function GetLocalAddressList() As List(Of String)
    Dim result As New List(Of String)
    result.Add(".")
    result.Add("127.0.0.1")
    result.Add("loopback")
    result.Add("(local)")
    result.Add(System.Environment.MachineName.ToLower())
    result.Add(My.Computer.Name.ToLower())
    Return result
  End Function

  Private Function LicensingServerIsLocal() As Boolean
    ' An empty host, a name starting with "lpc", or one of the local aliases counts as local.
    Return String.IsNullOrEmpty(_dalHostAddress) OrElse _
      _dalHostAddress.StartsWith("lpc") OrElse
      GetLocalAddressList().Contains(_dalHostAddress.ToLower())
  End Function


  Private Function DatabaseServerIsLocal() As Boolean
    ' Applies the same local test to the DataSource of the current connection string.
    Dim builder As System.Data.SqlClient.SqlConnectionStringBuilder = New SqlConnectionStringBuilder(_connectionString)
    Dim server As String = builder.DataSource
    Return String.IsNullOrEmpty(server) OrElse _
      server.StartsWith("lpc") OrElse
      GetLocalAddressList().Contains(server.ToLower())
  End Function

#End Region

#Region " Token Licensing "

  ''' <summary>
  ''' The reply must deserialize to an ArrayList holding the ProgramLicense at index 0 and the
  ''' SchoolChangedResponse at index 1.
  ''' </summary>
  Public Sub UpdateTokenUsage(ByVal modifiedTokens As ArrayList)
    Dim updateRequest As GatekeeperMessage = _
        SendMessage(New GatekeeperMessage(MessageType.UpdateLicensing, _
                                          SerializeMessageContent(modifiedTokens), _
                                          LocalEndPointAddress), True)
    ProcessLicenseUpdate(updateRequest)
  End Sub

  ''' <summary>
  ''' Sends the new install key and token key; the reply refreshes license and school token through
  ''' ProcessLicenseUpdate.
  ''' </summary>
  Public Sub UpdateLicenseInformation(ByVal installKey As String, ByVal tokenKey As String)
    Dim messageContent As New ArrayList(2)
    messageContent.Add(installKey)
    messageContent.Add(tokenKey)
    Dim response As GatekeeperMessage = SendMessage(New GatekeeperMessage(MessageType.ChangeLicense, SerializeMessageContent(messageContent), LocalEndPointAddress), True)
    ProcessLicenseUpdate(response)
  End Sub

#End Region

#Region " Program Limits "

  ''' <summary>
  ''' A zero acts as a wildcard at each level: an entry with Section 0 blocks its whole module,
  ''' General 0 its whole section, and Specific 0 its whole general group. With an entry (3, 2, 5,
  ''' 0), a request (3, 2, 5, 9) is blocked and (3, 2, 6, 1) is not. System administrators are never
  ''' blocked, and a caller that is not logged on gets an exception.
  ''' </summary>
  Public Function UserHasProgramLimitBlocked(ByVal moduleId As Integer, _
                                             ByVal sectionId As Integer, _
                                             ByVal generalId As Integer, _
                                             ByVal specificId As Integer) As Boolean
    If Not IsLoggedOn Then
      Throw New UnauthorizedAccessException("Unauthenticated user")
    End If

    Dim identity As ZalnevelIdentity = TryCast(_currentUser.Identity, ZalnevelIdentity)
    If identity.AccountType = ZalnevelAccountType.SystemAdministrator Then
      Return False
    End If

    'Ensure that our entry is in the locked list
    For i As Integer = 0 To _userLimits.Count - 1
      ' Entries for lower modules are skipped and the scan ends at the first higher module, which
      ' relies on the sorted order.
      If _userLimits(i).Module < moduleId Then
        Continue For
      ElseIf _userLimits(i).Module > moduleId Then
        Exit For

      ElseIf _userLimits(i).Section = 0 Then
        Return True
      ElseIf _userLimits(i).Section < sectionId Then
        Continue For
      ElseIf _userLimits(i).Section > sectionId Then
        Exit For

      ElseIf _userLimits(i).Section = sectionId Then
        If _userLimits(i).General = 0 Then
          Return True
        ElseIf _userLimits(i).General = 0 Then
          Return True
        ElseIf _userLimits(i).General < generalId Then
          Continue For
        ElseIf _userLimits(i).General > generalId Then
          Exit For

        ElseIf _userLimits(i).General = generalId Then
          If _userLimits(i).Specific = 0 Then
            Return True
          ElseIf _userLimits(i).Specific = specificId Then
            Return True
          ElseIf _userLimits(i).Specific > specificId Then
            Exit For
          End If
        End If
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Asks the database function for the text describing the four ids; a Nothing result becomes
  ''' InvalidOperationException.
  ''' </summary>
  Public Function GetProgramLimitDescription(ByVal moduleId As Integer, _
                                             ByVal sectionId As Integer, _
                                             ByVal generalId As Integer, _
                                             ByVal specificId As Integer) As String

    Using dal As SqlDataAccessLayer = New SqlDataAccessLayer()
      dal.CreateConnection(Me.ConnectionString)
      dal.Query = "SELECT dbo.GetFullLimitDescription(@ModuleID, @SectionID, @GeneralID, @SpecificID)"
      dal.AddParameter("@ModuleID", moduleId)
      dal.AddParameter("@SectionID", sectionId)
      dal.AddParameter("@GeneralID", generalId)
      dal.AddParameter("@SpecificID", specificId)
      Dim result As Object = dal.ExecuteScalar()
      If result IsNot Nothing Then
        Return CType(result, String)
      End If
    End Using

    Throw New InvalidOperationException("Invalid program limit specified")

  End Function

#End Region

#Region " Force Change of Password "

  ''' <summary>
  ''' Both overloads read the user record from the database, so they need the connection string that
  ''' logon provides.
  ''' </summary>
  Private Function GetZalnevelUserInfo(ByVal zalnevelUserId As Integer) As ZalnevelUserInfo
    Return New ZalnevelUserInfo(zalnevelUserId, Me.ConnectionString)
  End Function

  Private Function GetZalnevelUserInfo(ByVal userName As String) As ZalnevelUserInfo
    Return New ZalnevelUserInfo(userName, Me.ConnectionString)
  End Function

#End Region

#Region " Force User(s) Off "

  ''' <summary>
  ''' Sends without waiting; the target's client receives the message text through its Kicked event.
  ''' </summary>
  Public Sub KickUser(ByVal endPoint As String, ByVal message As String)
    If String.IsNullOrEmpty(endPoint) Then
      Throw New ArgumentNullException("endPoint")
    End If

    Dim request As KickUserRequest = New KickUserRequest
    request.ClientEndPoint = endPoint
    request.MessageFromKicker = message
    SendMessage(New GatekeeperMessage(MessageType.Kick, SerializeMessageContent(request)))
  End Sub

#End Region

#Region " Process Responses "

  ''' <summary>
  ''' Stores license, registration, banner and external address from the connect reply, and passes a
  ''' non-empty external address to the dispatcher for later messages. A reply that fails to
  ''' deserialize raises ErrorEncountered and leaves these fields unchanged.
  ''' </summary>
  Private Sub ProcessConnectResponse(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    End If
    Dim serializedMessageContent() As Byte = response.RawContent
    If serializedMessageContent IsNot Nothing AndAlso serializedMessageContent.Length > 0 Then
      Try
        Dim serverConnectResponse As ConnectResponse = DeserializeMessageContent(Of ConnectResponse)(serializedMessageContent)
        _zalnevelLicense = serverConnectResponse.ZalnevelLicense
        _zalnevelRegistration = serverConnectResponse.ZalnevelRegistration
        _serverBanner = serverConnectResponse.ServerBanner
        _clientExternalAddress = serverConnectResponse.ClientExternalAddress
        ' When the address is Nothing the comparison yields Nothing, which If treats as False.
        If _clientExternalAddress?.Length > 0 Then
          _dispatcher.LocalEndPointBytes = _clientExternalAddress
        End If
      Catch ex As Exception
        RaiseEvent ErrorEncountered(New SerializationException("Unexpected error deserializing connect response", ex))
      End Try
    End If
  End Sub

  Private Sub ProcessFileResponse(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    End If
    If response.Type = MessageType.FileTransfer Then
      Dim fullFilename As String = response.Content
      If fullFilename.Contains("ClientInstall\") AndAlso fullFilename.ToLower().EndsWith(".zip") Then
        Using zip As ZipFile = ZipFile.Read(response.Content)
          zip.ExtractAll(Path.GetDirectoryName(response.Content), ExtractExistingFileAction.OverwriteSilently)
        End Using
        File.Delete(response.Content)
      End If
    End If
  End Sub

  Private Sub ProcessScreenLockResponse(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    End If
    Dim serializedMessageContent() As Byte = response.RawContent
    If serializedMessageContent IsNot Nothing AndAlso serializedMessageContent.Length > 0 Then
      Try
        _lockRequestResponse = DeserializeMessageContent(Of LockScreenResponse)(serializedMessageContent)
      Catch ex As Exception
        RaiseEvent ErrorEncountered(New SerializationException("Unexpected error deserializing screen lock response", ex))
      End Try
    End If
  End Sub

  Private Sub ProcessKickMessage(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    End If
    RaiseEvent Kicked(response.Content)
  End Sub

  ''' <summary>
  ''' A reply without content throws, so ChangeSchool fails instead of keeping a stale school token.
  ''' </summary>
  Private Sub ProcessSchoolChange(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    ElseIf response.RawContent Is Nothing Then
      Throw New ArgumentOutOfRangeException("response")
    End If
    _schoolToken = DeserializeMessageContent(Of SchoolChangedResponse)(response.RawContent)
  End Sub

  Private Sub ProcessLicenseUpdate(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    ElseIf response.RawContent Is Nothing Then
      Throw New ArgumentOutOfRangeException("response")
    End If
    Dim result As ArrayList = DeserializeMessageContent(Of ArrayList)(response.RawContent)
    _zalnevelLicense = CType(result(0), ProgramLicense)
    _schoolToken = CType(result(1), SchoolChangedResponse)
  End Sub

  ''' <summary>
  ''' Replaces the license, adds each licensed module keyed by token type, and keeps the school
  ''' token list for GetSchoolTokenInformation to return.
  ''' </summary>
  Private Sub ProcessSchoolLicenseList(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    ElseIf response.RawContent Is Nothing Then
      Throw New ArgumentOutOfRangeException("response")
    End If
    Dim licenseList As SchoolLicenseList = DeserializeMessageContent(Of SchoolLicenseList)(response.RawContent)
    _zalnevelLicense = licenseList.ZalnevelLicense
    For Each licensedModule As ModuleLicense In licenseList.LicensedModules
      _licensedModules.Add(licensedModule.TokenType, licensedModule)
    Next
    _schoolTokenList = licenseList.SchoolTokenList
  End Sub

  Private Function ProcessServerIKNResponse(ByVal response As GatekeeperMessage) As String
    Return DeserializeMessageContent(Of String)(response.RawContent)
  End Function

  Private Function ProcessDeleteResetCodeResponse(ByVal response As GatekeeperMessage) As Boolean
    Return DeserializeMessageContent(Of Boolean)(response.RawContent)
  End Function

  Private Function ProcessGetResetCodeResponse(ByVal response As GatekeeperMessage) As ArrayList
    Return DeserializeMessageContent(Of ArrayList)(response.RawContent)
  End Function

  Private Function ProcessOptionsDefaultValueResponse(ByVal response As GatekeeperMessage) As String
    Return DeserializeMessageContent(Of String)(response.RawContent)
  End Function

  Private Function ProcessLastLoggedInSchoolNameResponse(ByVal response As GatekeeperMessage) As String
    Return DeserializeMessageContent(Of String)(response.RawContent)
  End Function

  Private Function ProcessResetCodeResponse(ByVal response As GatekeeperMessage) As Boolean
    Return DeserializeMessageContent(Of Boolean)(response.RawContent)
  End Function

  Private Function ProcessGetServerTime(ByVal response As GatekeeperMessage) As Date
    Return DeserializeMessageContent(Of Date)(response.RawContent)
  End Function

  Private Function ProcessZalnevelUserId(ByVal response As GatekeeperMessage) As Integer
    Return DeserializeMessageContent(Of Integer)(response.RawContent)
  End Function

  Private Function ProcessResetDestinations(ByVal response As GatekeeperMessage) As List(Of PasswordResetInfo)
    Return DeserializeMessageContent(Of List(Of PasswordResetInfo))(response.RawContent)
  End Function

  Private Function ProcessHasResetCode(ByVal response As GatekeeperMessage) As Boolean
    Return DeserializeMessageContent(Of Boolean)(response.RawContent)
  End Function

  ''' <summary>
  ''' BitConverter.ToBoolean reads the first reply byte, any nonzero byte meaning True; a reply with
  ''' no bytes makes it throw.
  ''' </summary>
  Private Sub ProcessChangePassword(ByVal response As GatekeeperMessage)
    _passwordChanged = BitConverter.ToBoolean(response.RawContent, 0)
  End Sub

  Private Sub ProcessResetPassword(ByVal response As GatekeeperMessage)
    _passwordChanged = BitConverter.ToBoolean(response.RawContent, 0)
  End Sub

  Private Sub ProcessUnlockUser(ByVal response As GatekeeperMessage)
    _userUnlocked = BitConverter.ToBoolean(response.RawContent, 0)
  End Sub

  Private Sub ProcessRepairResponse(ByVal response As GatekeeperMessage)
    _repairResponse = response.Content
  End Sub

  Private Sub ProcessRegistrationUpdate(ByVal response As GatekeeperMessage)
    _zalnevelRegistration = DeserializeMessageContent(Of ProgramRegistration)(response.RawContent)
  End Sub

  ''' <summary>
  ''' Leaves _serverFileList as Nothing when the reply is empty or does not deserialize, which the
  ''' file list methods treat as no files.
  ''' </summary>
  Private Sub ProcessFileListResponse(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    End If

    Dim serializedMessageContent() As Byte = response.RawContent
    If serializedMessageContent IsNot Nothing AndAlso serializedMessageContent.Length > 0 Then
      Try
        _serverFileList = DeserializeMessageContent(Of ArrayList)(serializedMessageContent)
      Catch ex As Exception
        RaiseEvent ErrorEncountered(New SerializationException("Unexpected error deserializing file list response", ex))
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Replaces the empty dictionary set by LoadFeatureFlags only when the reply deserializes.
  ''' </summary>
  Private Sub ProcessFeatureFlagList(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    End If

    Dim serializedMessageContent() As Byte = response.RawContent
    If serializedMessageContent IsNot Nothing AndAlso serializedMessageContent.Length > 0 Then
      Try
        _featureFlags = DeserializeMessageContent(Of Dictionary(Of String, Boolean))(serializedMessageContent)
      Catch ex As Exception
        RaiseEvent ErrorEncountered(New SerializationException("Unexpected error deserializing Feature Flag response", ex))
      End Try
    End If
  End Sub

  Private Sub ProcessBackupList(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    End If

    Dim serializedMessageContent() As Byte = response.RawContent
    If serializedMessageContent IsNot Nothing AndAlso serializedMessageContent.Length > 0 Then
      Try
        _backupFileList = DeserializeMessageContent(Of ArrayList)(serializedMessageContent)
      Catch ex As Exception
        RaiseEvent ErrorEncountered(New SerializationException("Unexpected error deserializing backup file list response", ex))
      End Try
    End If
  End Sub

  Private Sub ProcessDownloadedDatabaseBackup(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    ElseIf String.IsNullOrEmpty(response.Content) Then
      Throw New ArgumentException("response")
    End If
    _downloadedDatabaseBackupFile = response.Content
  End Sub

  ''' <summary>
  ''' Hashes the plain password with the salt from the step-one reply. Failures are turned into an
  ''' ErrorEncountered event and a Nothing result, which the callers check.
  ''' </summary>
  Private Function ProcessLoginResponseStepOne(ByVal response As GatekeeperMessage, ByVal plainTextPassword As String) As Byte()
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    ElseIf String.IsNullOrEmpty(plainTextPassword) Then
      Throw New ArgumentNullException("plainTextPassword")
    End If
    Try
      Dim loginResponse As LogonResponse = DeserializeMessageContent(Of LogonResponse)(response.RawContent)
      Dim clearPasswordHash As ClientPasswordHash = New ClientPasswordHash
      Return clearPasswordHash.HashPassword(loginResponse.SaltBytes, plainTextPassword)
    Catch ex As Exception
      _currentUser = Nothing
      RaiseEvent ErrorEncountered(New SerializationException("Unexpected error deserializing login response at step one", ex))
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Stores the principal and builds the two connection strings. "tcp:" is stripped from data
  ''' source and failover partner, so "tcp:db01,1433" becomes "db01,1433". With a failover partner,
  ''' the TCP network library is chosen and PersistSecurityInfo is set for SQL logins. The client
  ''' and reporting strings get different application names.
  ''' </summary>
  Private Sub ProcessLoginResponseStepTwo(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    End If

    Dim serializedMessageContent() As Byte = response.RawContent
    If serializedMessageContent IsNot Nothing AndAlso serializedMessageContent.Length > 0 Then
      Try
        'Deserialize response to a LogonResponse and then convert that to a ZalnevelPrincipal
        Dim loginResponse As LogonResponse = DeserializeMessageContent(Of LogonResponse)(serializedMessageContent)
        _currentUser = loginResponse.UserPrincipal

        'Update the host address if an internal host name exists in our connection string
        Dim failoverPartner As String = String.Empty
        Dim builder = New SqlConnectionStringBuilder(loginResponse.ConnectionString)
        Dim server = builder.DataSource.Replace("tcp:", String.Empty)
        If Not String.IsNullOrEmpty(builder.FailoverPartner) Then
          failoverPartner = builder.FailoverPartner.Replace("tcp:", String.Empty)
        End If
        builder.DataSource = server
        If Not String.IsNullOrEmpty(failoverPartner) Then
          builder.NetworkLibrary = "dbmssocn"
          builder.FailoverPartner = failoverPartner
          If Not builder.IntegratedSecurity Then
            builder.PersistSecurityInfo = True
          End If
        End If
        builder.ApplicationName = "Zalnevel v10 Client"
        _connectionString = builder.ConnectionString

        If Not String.IsNullOrEmpty(loginResponse.ConnectionStringForReporting) Then
          ' Without a separate reporting string, the builder already used for the client string is
          ' reused, and its settings are reapplied below under the reporting name.
          builder = New SqlConnectionStringBuilder(loginResponse.ConnectionStringForReporting)
        End If
        builder.DataSource = server
        If Not String.IsNullOrEmpty(failoverPartner) Then
          builder.NetworkLibrary = "dbmssocn"
          builder.FailoverPartner = failoverPartner
          If Not builder.IntegratedSecurity Then
            builder.PersistSecurityInfo = True
          End If
        End If
        builder.ApplicationName = "Zalnevel v10 Reporting"
        _connectionStringForReporting = builder.ConnectionString

      Catch ex As Exception
        _currentUser = Nothing
        RaiseEvent ErrorEncountered(New SerializationException("Unexpected error deserializing login response", ex))
      End Try
    End If
  End Sub

  ''' <summary>
  ''' A successful device reply has the form "deviceName~connection string"; the part before "~"
  ''' becomes the username and the second part the connection string. Without "~" nothing changes,
  ''' so the username stays empty and IsLoggedOn stays False.
  ''' </summary>
  Private Sub ProcessDeviceLoginResponse(ByVal response As GatekeeperMessage)
    If response Is Nothing Then
      Throw New ArgumentNullException("response")
    End If

    If response.Content.Contains("~") Then
      Dim userAndConnection As String() = response.Content.Split(New Char() {"~"c}, StringSplitOptions.RemoveEmptyEntries)
      _currentUsername = userAndConnection(0)
      _connectionString = String.Empty
      _connectionStringForReporting = String.Empty
      Dim builder As New SqlConnectionStringBuilder(userAndConnection(1))
      builder.ApplicationName = "Zalnevel v10 Check-In"
      _connectionString = builder.ConnectionString
    End If

  End Sub

  ''' <summary>
  ''' Raises Disconnected with the server's reason, or a default text when none came, ignoring
  ''' handler exceptions, and then disconnects.
  ''' </summary>
  Private Sub ProcessLogout(ByVal reason As GatekeeperMessage)
    Try
      Me._disconnecting = True
      If String.IsNullOrEmpty(reason.Content) Then
        RaiseEvent Disconnected("No reason specified; unexpected server shutdown")
      Else
        RaiseEvent Disconnected(reason.Content)
      End If
    Catch
      'Eat everything.
    Finally
      Disconnect()
    End Try
  End Sub

#End Region

#Region " Server Search "

  ''' <summary>
  ''' Broadcasts the ASCII text "Zalnevel" to the broadcast port, then lets a background thread
  ''' collect replies for up to millisecondsTimeout. Leaving the Using closes the UDP client, which
  ''' ends the thread's Receive; the thread gets one more second before it is aborted. The returned
  ''' list is the shared list itself, not a copy.
  ''' </summary>
  Public Shared Function SearchForLicensingServers(ByVal broadcastAddress As IPAddress, ByVal millisecondsTimeout As Integer) As ArrayList
    LicensingClient.FoundServerList.Clear()

    'Send out a broadcast requesting servers to identify themselves as "Zalnevel"
    Dim searchThread As Thread = Nothing
    Try
      Using broadcastClient As UdpClient = New UdpClient
        broadcastClient.EnableBroadcast = True
        Dim sendBytes() As Byte = Encoding.ASCII.GetBytes("Zalnevel")
        Dim search As ServerFinderInformation
        search = New ServerFinderInformation
        search.BroadcastClient = broadcastClient
        search.BroadcastEndPoint = New System.Net.IPEndPoint(broadcastAddress, Constants.BroadcastListeningPort)
        search.BroadcastClient.Send(sendBytes, sendBytes.Length, search.BroadcastEndPoint)
        searchThread = New Thread(AddressOf LicensingClient.SearchForLicensingServersResponse)
        searchThread.Name = "LicensingClient.SearchForLicensingServers"
        searchThread.IsBackground = True
        searchThread.Start(search)
        searchThread.Join(millisecondsTimeout)
      End Using
    Finally
      Try
        If searchThread IsNot Nothing AndAlso Not searchThread.Join(1000) Then
          searchThread.Abort()
        End If
      Catch
      End Try
    End Try

    Return LicensingClient.FoundServerList
  End Function

  ''' <summary>
  ''' Receives until the UDP client is disposed, deserializing each datagram into a
  ''' BroadcastResponse with the custom binder and simple assembly names; datagrams that fail to
  ''' deserialize are ignored.
  ''' </summary>
  Private Shared Sub SearchForLicensingServersResponse(ByVal parameter As Object)
    If parameter Is Nothing Then
      Throw New ArgumentNullException("parameter")
    ElseIf Not TypeOf parameter Is ServerFinderInformation Then
      Throw New ArgumentOutOfRangeException("parameter")
    End If
    Dim state As ServerFinderInformation = CType(parameter, ServerFinderInformation)

    Do
      Try
        Dim serverAddressBytes() As Byte = state.BroadcastClient.Receive(state.BroadcastEndPoint)
        Dim response As BroadcastResponse
        Using responseStream As New MemoryStream(serverAddressBytes)
          Dim formatter As BinaryFormatter = New BinaryFormatter
          formatter.AssemblyFormat = FormatterAssemblyStyle.Simple
          formatter.Binder = New MessageContentBinder()
          response = DirectCast(formatter.Deserialize(responseStream), BroadcastResponse)
        End Using
        SyncLock FoundServerList
          FoundServerList.Add(response)
        End SyncLock

      Catch ex As ObjectDisposedException
        Return 'the search is over and its client closed: the thread ends instead of spinning until it is aborted
      Catch
      End Try
    Loop
  End Sub

#End Region

#Region " Send/Receive Messages "

  ''' <summary>
  ''' Fire-and-forget send with no reply handling.
  ''' </summary>
  Private Sub SendMessage(ByVal message As GatekeeperMessage)
    If Not Me.IsConnected Then
      Throw New InvalidOperationException("Not connected")
    End If
    _dispatcher.SendMessage(message)
  End Sub

  ''' <summary>
  ''' Every request that expects a reply goes through here. An InformationMessage reply raises its
  ''' event and is returned. A Logout or Kick reply ends the session and comes out as "Not
  ''' connected". An Error reply becomes ApplicationException with the server's text. A Nothing
  ''' reply from the dispatcher also counts as disconnected.
  ''' </summary>
  Private Function SendMessage(ByVal message As GatekeeperMessage, ByVal waitForResponse As Boolean) As GatekeeperMessage
    If Not Me.IsConnected Then
      Throw New InvalidOperationException("Not connected")
    End If
    Dim response As GatekeeperMessage = _dispatcher.SendMessage(message, waitForResponse)
    If response Is Nothing Then
      Throw New InvalidOperationException("Not connected")
    End If

    Select Case response.Type
      Case MessageType.InformationMessage
        RaiseEvent InformationMessage(response.Content)
      Case MessageType.Logout
        ProcessLogout(response)
        response = Nothing
      Case MessageType.Kick
        ProcessKickMessage(response)
        response = Nothing
      Case MessageType.Error
        Throw New ApplicationException(response.Content)
    End Select
    If response Is Nothing Then 'a logout or kick has ended the connection, so the callers get no response to read
      Throw New InvalidOperationException("Not connected")
    End If

    Return response
  End Function

  ''' <summary>
  ''' Handles messages the dispatcher delivers outside a request-reply pair; types other than the
  ''' three below are ignored.
  ''' </summary>
  Private Sub ProcessResponseEventCallback(ByVal response As GatekeeperMessage)
    Select Case response.Type
      Case MessageType.InformationMessage
        RaiseEvent InformationMessage(response.Content)
      Case MessageType.Logout
        ProcessLogout(response)
      Case MessageType.Kick
        ProcessKickMessage(response)
    End Select
  End Sub

#End Region

#Region " Dispose "

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' Disconnects only when called from Dispose; the log writer is disposed in either case.
  ''' </summary>
  Private Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      Disconnect()
    End If
    If _logWriter IsNot Nothing Then
      _logWriter.Dispose()
    End If
  End Sub

#End Region

#Region " Log Exceptions "

  ''' <summary>
  ''' Runs for each ErrorEncountered this class raises, in addition to any outside subscribers.
  ''' </summary>
  Private Shared Sub LicensingClient_ErrorEncountered(ByVal ex As Exception) Handles Me.ErrorEncountered
    LogException(ex)
  End Sub

  ''' <summary>
  ''' Appends one line to LicensingErrorLog.txt in the working directory, such as "(yyyy-MM-dd
  ''' HH:mm:ss) [0007] exception text" for thread 7; failures to write are ignored. The update
  ''' cleanup keeps this file.
  ''' </summary>
  Private Shared Sub LogException(ByVal ex As Exception)
    If ex Is Nothing Then
      Return
    End If
    Try
      Using errorLog As FileStream = New FileStream("LicensingErrorLog.txt", FileMode.Append)
        Using errorWriter As StreamWriter = New StreamWriter(errorLog)
          errorWriter.WriteLine(String.Format("({0}) [{1:D4}] {2}", DateTime.Now.ToString(LicensingClient.UserInterfaceDateTimeFormat), Thread.CurrentThread.ManagedThreadId, ex.ToString()))
        End Using
      End Using
    Catch
    Finally
    End Try
  End Sub

#End Region

#Region " File Copy Progress "

  Private Sub FileTransferProgressChangedHandler(ByVal bytesSoFar As Long, _
                                                 ByVal bytesTotal As Long)
    RaiseEvent FileTransferProgressChanged(bytesSoFar, bytesTotal)
  End Sub

#End Region

#Region " LicensingClient Update Checking "

  ''' <summary>
  ''' Unforced checks are throttled: the time is recorded before the check, so a second unforced
  ''' call 30 seconds later returns False without contacting the server. Any exception, including a
  ''' failed connect, also yields False.
  ''' </summary>
  Public Function ServerHasUpdates(ByVal forceCheck As Boolean) As Boolean
    'Returns true if the server has updates to apply
    Try
      If Not Me.IsConnected Then
        Connect()
      End If

      If Not forceCheck Then
        If _lastLocalUpdateCheck > Date.MinValue AndAlso Date.UtcNow.Subtract(_lastLocalUpdateCheck).TotalSeconds < 60 Then
          Return False
        End If
        _lastLocalUpdateCheck = Date.UtcNow
      End If

      Dim serverFilesNeedingUpdate As List(Of FileList) = Me.GetListOfClientFilesThatNeedUpdating

      Dim numberOfFilesToUpdate As Integer = 0
      If Not serverFilesNeedingUpdate Is Nothing Then
        numberOfFilesToUpdate = serverFilesNeedingUpdate.Count
      End If

      Return numberOfFilesToUpdate <> 0

    Catch
      Return False
    End Try
  End Function

#End Region

#Region " LastLoadDatabase and Current Port"

  ''' <summary>
  ''' Compares the database id from the license with LastDatabaseID in the client configuration; a
  ''' missing entry counts as a change. On a change the entry is added or updated, a line is logged
  ''' and the configuration saved, and the log writer is closed afterwards.
  ''' </summary>
  Private Sub LogDatabaseIdChanges()
    If String.IsNullOrEmpty(_serverBanner) Then
      Return
    End If
    Dim databaseIdChanged As Boolean = False
    Dim zalnevelConfiguration As Configuration = GetZalnevelConfig()
    Dim lastDatabaseIdKeyValue As KeyValueConfigurationElement = zalnevelConfiguration.AppSettings.Settings("LastDatabaseID")
    If lastDatabaseIdKeyValue Is Nothing Then
      zalnevelConfiguration.AppSettings.Settings.Add("LastDatabaseID", DatabaseId)
      databaseIdChanged = True
    Else
      If lastDatabaseIdKeyValue.Value <> DatabaseId Then
        databaseIdChanged = True
        lastDatabaseIdKeyValue.Value = DatabaseId
      End If
    End If

    If databaseIdChanged Then
      Try
        WriteLogMessage(String.Format("Licensing server changed: ServerAddress=[{0}] RemoteEndpoint=[{1}] DatabaseID=[{2}]", ServerAddress, RemoteEndPoint, DatabaseId))
        zalnevelConfiguration.Save()
      Finally
        If _logWriter IsNot Nothing Then
          Try
            _logWriter.Close()
            _logWriter.Dispose()
            _logWriter = Nothing 'the next message opens the log again
          Catch
          End Try
        End If
      End Try
    End If

  End Sub

#End Region

#Region " Log Writing "
  ''' <summary>
  ''' Opens LicensingClient.log under LogFiles in append mode with read sharing; the update cleanup
  ''' never moves files under LogFiles.
  ''' </summary>
  Private Sub InitializeLog()
    Dim logDirectory As String = Path.Combine(My.Application.Info.DirectoryPath, "LogFiles\")
    If Not Directory.Exists(logDirectory) Then
      Directory.CreateDirectory(logDirectory)
    End If
    Dim filename As String = Path.Combine(logDirectory, "LicensingClient.log")
    _logWriter = New StreamWriter(New FileStream(filename, FileMode.Append, FileAccess.Write, FileShare.Read))
  End Sub
  ''' <summary>
  ''' Blank messages are skipped. Failures while opening the log propagate to the caller, while
  ''' failures writing a line are ignored. Each line is flushed under a lock on the writer.
  ''' </summary>
  Private Sub WriteLogMessage(ByVal message As String)
    message = message.TrimEnd()
    If message.Length = 0 Then
      Return
    End If
    If _logWriter Is Nothing Then
      InitializeLog()
    End If
    Try
      Dim dateString As String = DateTime.Now.ToString(LicensingClient.UserInterfaceDateTimeFormat)
      SyncLock _logWriter
        _logWriter.WriteLine(String.Format("({0}) {1}", dateString, message))
        _logWriter.Flush()
      End SyncLock
    Catch
    End Try
  End Sub
#End Region

End Class
