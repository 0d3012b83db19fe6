#Region " Imports "

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Ionic.Zip
Imports Microsoft.VisualBasic.Devices
Imports System.Configuration
Imports Zalnevel.Security
Imports Zalnevel.DataTypes
Imports Zalnevel.Licensing

#End Region ' Imports

''' <summary>
''' The client implementation of ILicensingClient that interacts with a Zalnevel licensing server
''' </summary>
<CLSCompliant(False)>
Public NotInheritable Class LicensingClient
    Implements IDisposable, ILicensingClient

    ''' <summary>
    ''' Raised when an unexpected error is encountered.
    ''' </summary>
    ''' <param name="ex">The unexpected exception</param>
    Public Event ErrorEncountered(ex As Exception) Implements ILicensingClient.ErrorEncountered

    ''' <summary>
    ''' Notifies when the user has been kicked on the server
    ''' </summary>
    ''' <param name="messageFromKicker">Message from the administrator performing the kick</param>
    Public Event Kicked(messageFromKicker As String) Implements ILicensingClient.Kicked

    ''' <summary>
    ''' Raised when the connection to a Zalnevel licensing server is lost
    ''' </summary>
    ''' <param name="disconnectReason">The reason that the connection was lost</param>
    ''' <remarks>
    ''' An explicit call to the Disconnect method should not cause this event to be raised.
    ''' </remarks>
    Public Event Disconnected(disconnectReason As String) Implements ILicensingClient.Disconnected

    ''' <summary>
    ''' Raised when a chunk of a file has been transferred during file operations
    ''' </summary>
    Public Event FileTransferProgressChanged(bytesSoFar As Long, bytesTotal As Long) Implements ILicensingClient.FileTransferProgressChanged

    ''' <summary>
    ''' Raised when an information message has been received from the server
    ''' </summary>
    ''' <param name="message">The message text</param>
    Public Event InformationMessage(message As String) Implements ILicensingClient.InformationMessage


    Const UserInterfaceDateTimeFormat As String = "yyyy-MM-dd hh:mm:ss"

#Region " Private Members "


    Private _MachineId As String
    ''' <summary>
    ''' Some of our software is tied to specific computer Machine ID's
    ''' This property is used to identify the computer on which ZalnevelClient is running on
    ''' </summary>
    Public ReadOnly Property MachineId As String Implements ILicensingClient.MachineId
        Get
            Return _MachineId
        End Get
    End Property


    Private _dalHostAddress As String
    Private _dalPort As Integer
    Private ReadOnly _isLogEnabled As Boolean
    Private _dalClient As TcpClient
    Private _currentUser As ZalnevelPrincipal
    Private _disconnecting As Boolean = False
    Private _downloadedDatabaseBackupFile As String
    Private _loggedOnAsDevice As Boolean = False
    ' Dispatcher is used for Asynchronous mode of communication. 
    Private _dispatcher As MessageDispatcher
    ' the value stored in _schoolId changes when the user changes schools
    Private _schoolId As Integer = Integer.MinValue
    Private _passwordChanged As Boolean = False
    Private _forcePasswordChange As Boolean = False
    Private _userUnlocked As Boolean = False
    Private _raiseFileTransferProgressEvents As Boolean = False
    Private _currentUsername As String = String.Empty
    Private _serverBanner As String
    Private _connectionString As String
    Private _connectionStringForReporting As String
    Private _schoolToken As MessageTypes.SchoolChangedResponse
    Private _zalnevelLicense As New MessageTypes.ProgramLicense
    Private _zalnevelRegistration As MessageTypes.ProgramRegistration = Nothing
    ' when a client connects, the server sends its 'client external address' which is stored in _clientExternalAddress
    Private _clientExternalAddress(-1) As Byte
    ' Hashtable of Module usage for the current school computed from the tokens stored on the LLS. 
    Private ReadOnly _licensedModules As New Dictionary(Of ModuleTokenType, MessageTypes.ModuleLicense)
    Private _serverFileList As ArrayList = Nothing
    Private _backupFileList As ArrayList = Nothing
    Private _schoolTokenList As ArrayList = Nothing ' to store the school token list for the form display
    Private _lastLocalUpdateCheck As Date = Date.MinValue
    Private _repairResponse As String = String.Empty

    ' to hold the working files for the Client Version Update.
    Private _clientFilesChecksumEvent As ManualResetEvent
    Private _clientFileChecksums As Dictionary(Of String, UInt32)

    Private ReadOnly _logger As Logger

#End Region ' Private Members

#Region " Constructors "

    ''' <summary>
    ''' Initiates a connection using the licensing client
    ''' This constructor is used by ClientPC, which does not send the DAL host address and port to the client like ClientMS via ServerCallProxy.
    ''' Hence, the Licensing host address and port are collected from the client's configuration file.
    ''' This constructor exists for now for compatibility.
    ''' </summary>
    Public Sub New()
        ' Both constructors follow the same order: resolve the machine id, build the logger from
        ' the licensing log switch, settle the host and port, then call Connect at once. A new
        ' instance has therefore already attempted its connection before the caller can subscribe
        ' to any event. This constructor reads the host and port from the client configuration
        ' file.
        _MachineId = New MachineInfo().CheckMachineID()
        _isLogEnabled = Licensing.IsLogEnabled
        _logger = New Logger(_isLogEnabled)
        LoadZalnevelLicensingConfiguration()
        _logger.WriteToLog($"LicensingClient Initialized MachineID=[{MachineId}]")
        ' Connect runs inside the constructor, so an unreachable server surfaces as an exception
        ' from New. TcpClient.Connect throws a SocketException in that case. A reply without a
        ' banner lets the instance be created, but Connect's False result is discarded and the
        ' caller has to test IsConnected or ServerBanner.
        Connect()
    End Sub


    ''' <summary>
    ''' Initiates a connection using the licensing client
    ''' This constructor is used by ClientMS, which gets the DAL host address and port via ServerCallProxy
    ''' </summary>
    ''' <param name="host">Licensing server host address</param>
    ''' <param name="port">TCP port number on which to make the connection</param>
    Public Sub New(host As String, port As Integer)
        ' Host and port are taken exactly as given; no configuration lookup and no default
        ' substitution takes place on this path.
        _dalHostAddress = host
        _dalPort = port
        _MachineId = New MachineInfo().CheckMachineID()
        _isLogEnabled = Licensing.IsLogEnabled
        _logger = New Logger(_isLogEnabled)
        _logger.WriteToLog($"LicensingClient Initialized MachineID=[{MachineId}]")
        Connect()
    End Sub


    ''' <summary>
    ''' The class handles its own ErrorEncountered event, so every error raised through it is
    ''' written to the log as well as reaching outside handlers. A Nothing exception is ignored.
    ''' </summary>
    Private Sub LicensingClient_ErrorEncountered(ex As Exception) Handles Me.ErrorEncountered
        If IsNothing(ex) Then Return

        _logger.WriteToLog($"Error: {ex}")
    End Sub

    Public ReadOnly Property ServerBanner As String Implements ILicensingClient.ServerBanner
        Get
            Return _serverBanner
        End Get
    End Property

    Public ReadOnly Property ServerEndPoint As String Implements ILicensingClient.ServerEndPoint
        Get
            ' Produces "host:port" from the stored fields, for example "srv01:5000"; it reflects
            ' configuration, not the live socket, so it has a value even while disconnected.
            Return String.Format(_dalHostAddress & ":" & CStr(_dalPort))
        End Get
    End Property

    Public ReadOnly Property ServerAddress As String Implements ILicensingClient.ServerAddress
        Get
            Return _dalHostAddress
        End Get
    End Property

    Public ReadOnly Property ServerPort As Integer Implements ILicensingClient.ServerPort
        Get
            Return _dalPort
        End Get
    End Property

    ''' <summary>
    ''' Gets the version of the Licensing Server
    ''' For this to work the server banner is required to include the version term in accordance with the format:
    ''' Name(v10.x.y) - Version ...
    ''' </summary>
    Public ReadOnly Property ServerVersion As Version Implements ILicensingClient.ServerVersion
        Get
            Try

                ' With no banner, which is the case before any successful connect response, the
                ' version is 0.0.
                If String.IsNullOrEmpty(_serverBanner) Then
                    Return New Version()
                End If

                If _serverBanner.Contains("v10.") AndAlso _serverBanner.Contains(".") AndAlso _serverBanner.Contains(" - ") Then

                    ' The +1 skips the "v", so the substring starts at the major number "10".
                    Dim startIndex As Integer = _serverBanner.IndexOf("v10.", StringComparison.Ordinal) + 1
                    Dim endIndex As Integer = _serverBanner.IndexOf(" - ", startIndex, StringComparison.Ordinal)

                    ' Example: for the banner "Name(v10.2.3) - Version", startIndex points at
                    ' "10.2.3) - Version" and endIndex at " - ". The substring "10.2.3)" loses its
                    ' ")" and parses as 10.2.3. A banner missing any marker, or a text that
                    ' Version cannot parse, falls through to Version 0.0, which compares lower
                    ' than any real version.
                    Return New Version(_serverBanner.Substring(startIndex, endIndex - startIndex).TrimEnd(")"c))
                End If

            Catch ex As Exception
                ' Soft Exception - No need to log
            End Try
            Return New Version() ' Server Version Not Found
        End Get
    End Property

#End Region ' Constructors

#Region " Properties "

    Public ReadOnly Property UpdateFileUriLookup As Dictionary(Of String, String) Implements ILicensingClient.UpdateFileUriLookup
        Get
            ' Reading this property always throws, and IsApi returns False for this class, so
            ' callers holding the interface must not read it here.
            Throw New NotImplementedException("This Property only applies to Licensing API")
        End Get
    End Property

    Public ReadOnly Property ConnectionString() As String Implements ILicensingClient.ConnectionString
        Get
            Return _connectionString
        End Get
    End Property

    Public ReadOnly Property ConnectionStringForReporting() As String Implements ILicensingClient.ConnectionStringForReporting
        Get
            Return _connectionStringForReporting
        End Get
    End Property

    Public ReadOnly Property DatabaseId() As String Implements ILicensingClient.DatabaseId
        Get
            ' DatabaseId, InstallationId, TokenLicense and the license counts read
            ' _zalnevelLicense. That object is replaced by connect, school-license-list and
            ' license-update replies; before any of those it is the empty ProgramLicense created
            ' with the field.
            Return _zalnevelLicense.DatabaseId
        End Get
    End Property

    Public ReadOnly Property InstallationId() As String Implements ILicensingClient.InstallationId
        Get
            Return _zalnevelLicense.InstallationId
        End Get
    End Property

    Public ReadOnly Property TokenLicense() As String Implements ILicensingClient.TokenLicense
        Get
            Return _zalnevelLicense.TokenLicense
        End Get
    End Property

    Public ReadOnly Property ClientAccessLicenseCount() As Integer Implements ILicensingClient.ClientAccessLicenseCount
        Get
            Return _zalnevelLicense.ClientAccessLicenses
        End Get
    End Property

    ''' <summary>
    ''' Answers from the module table filled by GetSchoolTokenInformation, without a server trip. A
    ''' None program type, or a token type absent from the table, yields 0, and so does any table
    ''' read before that method has run.
    ''' </summary>
    Public Function GetPurchasedTokenCount(licenseProgramType As MessageTypes.ProgramType, tokenType As ModuleTokenType) As UInt16 Implements ILicensingClient.GetPurchasedTokenCount
        If licenseProgramType = MessageTypes.ProgramType.None OrElse Not _licensedModules.ContainsKey(tokenType) Then
            Return 0
        End If
        Try
            ' Full licenses read FullTokens and every other non-None type reads MiniTokens; the
            ' Try turns any failure while reading into 0.
            If licenseProgramType = MessageTypes.ProgramType.Full Then
                Return _licensedModules(tokenType).FullTokens
            End If
            Return _licensedModules(tokenType).MiniTokens
        Catch
            Return 0
        End Try

    End Function

    Public ReadOnly Property LicenseType() As MessageTypes.ProgramType Implements ILicensingClient.LicenseType
        Get
            ' Reflects the school token last received from ChangeSchool, TokenUsageUpdate or
            ' LicenseUpdate, so it changes only when one of those round trips completes.
            Return _schoolToken.LicenseType
        End Get
    End Property

    Public ReadOnly Property LicensedForFamilyData() As Boolean Implements ILicensingClient.LicensedForFamilyData
        Get
            ' A SchoolID below 1 means no school is selected: the initial Integer.MinValue, or the
            ' -1 that ChangeSchool stores for a non-positive id. In that case the
            ' organization-wide flag from the program license answers. Otherwise the school token
            ' must carry a license type other than None and also the module's own flag. Every
            ' LicensedFor property below repeats this rule for its module.
            If SchoolID < 1 Then
                Return OrganizationLicensedForFamilyData
            Else
                Return LicenseType <> MessageTypes.ProgramType.None AndAlso _schoolToken.LicensedForFamilyData
            End If
        End Get
    End Property

    Public ReadOnly Property LicensedForFamilyAccounting() As Boolean Implements ILicensingClient.LicensedForFamilyAccounting
        Get
            If SchoolID < 1 Then
                Return OrganizationLicensedForFamilyAccounting
            Else
                Return LicenseType <> MessageTypes.ProgramType.None AndAlso _schoolToken.LicensedForFamilyAccounting
            End If
        End Get
    End Property

    Public ReadOnly Property LicensedForAgencyAccounting() As Boolean Implements ILicensingClient.LicensedForAgencyAccounting
        Get
            If SchoolID < 1 Then
                Return OrganizationLicensedForAgencyAccounting
            Else
                Return LicenseType <> MessageTypes.ProgramType.None AndAlso _schoolToken.LicensedForAgencyAccounting
            End If
        End Get
    End Property

    Public ReadOnly Property LicensedForMealTracker() As Boolean Implements ILicensingClient.LicensedForMealTracker
        Get
            If SchoolID < 1 Then
                Return OrganizationLicensedForMealTracker
            Else
                Return LicenseType <> MessageTypes.ProgramType.None AndAlso _schoolToken.LicensedForMealTracker
            End If
        End Get
    End Property

    Public ReadOnly Property LicensedForAttendanceTracker() As Boolean Implements ILicensingClient.LicensedForAttendanceTracker
        Get
            If SchoolID < 1 Then
                Return OrganizationLicensedForAttendanceTracker
            Else
                Return LicenseType <> MessageTypes.ProgramType.None AndAlso _schoolToken.LicensedForAttendanceTracker
            End If
        End Get
    End Property

    Public ReadOnly Property LicensedForEmployeeData() As Boolean Implements ILicensingClient.LicensedForEmployeeData
        Get
            If SchoolID < 1 Then
                Return OrganizationLicensedForEmployeeData
            Else
                Return LicenseType <> MessageTypes.ProgramType.None AndAlso _schoolToken.LicensedForEmployeeData
            End If
        End Get
    End Property

    Public ReadOnly Property LicensedForPayroll() As Boolean Implements ILicensingClient.LicensedForPayroll
        Get
            If SchoolID < 1 Then
                Return OrganizationLicensedForPayroll
            Else
                Return LicenseType <> MessageTypes.ProgramType.None AndAlso _schoolToken.LicensedForPayroll
            End If
        End Get
    End Property

    Public ReadOnly Property LicensedForExpensesAndLedger() As Boolean Implements ILicensingClient.LicensedForExpensesAndLedger
        Get
            If SchoolID < 1 Then
                Return OrganizationLicensedForExpensesAndLedger
            Else
                Return LicenseType <> MessageTypes.ProgramType.None AndAlso _schoolToken.LicensedForExpensesAndLedger
            End If
        End Get
    End Property

    Public ReadOnly Property LicensedForActivityManager() As Boolean Implements ILicensingClient.LicensedForActivityManager
        Get
            If SchoolID < 1 Then
                Return OrganizationLicensedForActivityManager
            Else
                Return LicenseType <> MessageTypes.ProgramType.None AndAlso _schoolToken.LicensedForActivityManager
            End If
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForFamilyData() As Boolean Implements ILicensingClient.OrganizationLicensedForFamilyData
        Get
            ' The organization-level flags come straight from _zalnevelLicense and ignore the
            ' selected school; the LicensedFor properties fall back to them only while no school
            ' is selected.
            Return _zalnevelLicense.OrganizationLicensedForFD
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForFamilyAccounting() As Boolean Implements ILicensingClient.OrganizationLicensedForFamilyAccounting
        Get
            Return _zalnevelLicense.OrganizationLicensedForFA
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForAgencyAccounting() As Boolean Implements ILicensingClient.OrganizationLicensedForAgencyAccounting
        Get
            Return _zalnevelLicense.OrganizationLicensedForAG
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForMealTracker() As Boolean Implements ILicensingClient.OrganizationLicensedForMealTracker
        Get
            Return _zalnevelLicense.OrganizationLicensedForMT
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForAttendanceTracker() As Boolean Implements ILicensingClient.OrganizationLicensedForAttendanceTracker
        Get
            Return _zalnevelLicense.OrganizationLicensedForAT
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForEmployeeData() As Boolean Implements ILicensingClient.OrganizationLicensedForEmployeeData
        Get
            Return _zalnevelLicense.OrganizationLicensedForED
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForPayroll() As Boolean Implements ILicensingClient.OrganizationLicensedForPayroll
        Get
            Return _zalnevelLicense.OrganizationLicensedForPR
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForExpensesAndLedger() As Boolean Implements ILicensingClient.OrganizationLicensedForExpensesAndLedger
        Get
            Return _zalnevelLicense.OrganizationLicensedForEL
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForActivityManager() As Boolean Implements ILicensingClient.OrganizationLicensedForActivityManager
        Get
            Return _zalnevelLicense.OrganizationLicensedForAM
        End Get
    End Property

    Public ReadOnly Property LicensingProblems() As Boolean Implements ILicensingClient.LicensingProblems
        Get
            Return _zalnevelLicense.LicensingProblems
        End Get
    End Property

    Public ReadOnly Property SchoolID() As Integer Implements ILicensingClient.SchoolID
        Get
            Return _schoolId
        End Get
    End Property

    Public Property RaiseFileTransferProgressEvents() As Boolean Implements ILicensingClient.RaiseFileTransferProgressEvents
        Get
            Return _raiseFileTransferProgressEvents
        End Get
        Set(value As Boolean)
            ' True installs a delegate on StreamHelper that forwards each transferred chunk to
            ' FileTransferProgressChanged, and False removes it. The delegate is set through the
            ' StreamHelper type rather than on this instance, so the most recent assignment
            ' decides whether progress is reported.
            _raiseFileTransferProgressEvents = value
            If _raiseFileTransferProgressEvents Then
                StreamHelper.TransferProgressDelegate = New FileTransferProgressChangedDelegate(AddressOf FileTransferProgressChangedHandler)
            Else
                StreamHelper.TransferProgressDelegate = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the local end point of a connected socket.
    ''' </summary>
    ''' <value>The local end point of a connected socket.</value>
    Private ReadOnly Property LocalEndPoint() As System.Net.EndPoint
        Get
            If IsConnected Then
                Return _dalClient.Client.LocalEndPoint
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property LocalEndPointAddress() As Byte() Implements ILicensingClient.LocalEndPointAddress
        Get
            ' Prefers the address the server reported in the connect response. When none was
            ' reported, it falls back to the IP bytes of the local socket, which needs a live
            ' _dalClient. Most requests pass these bytes as the message's address argument, so
            ' this is evaluated on almost every round trip.
            Return If(_clientExternalAddress IsNot Nothing AndAlso _clientExternalAddress.Length > 0, _clientExternalAddress, CType(_dalClient.Client.LocalEndPoint, System.Net.IPEndPoint).Address.GetAddressBytes())
        End Get
    End Property

    Public ReadOnly Property RemoteEndPoint() As System.Net.EndPoint Implements ILicensingClient.RemoteEndPoint
        Get
            If IsConnected Then
                Return _dalClient.Client.RemoteEndPoint
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property AuthenticatedUser() As ZalnevelPrincipal Implements ILicensingClient.AuthenticatedUser
        Get
            If IsLoggedOn Then
                Return _currentUser
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IsLoggedOn() As Boolean Implements ILicensingClient.IsLoggedOn
        Get
            ' Device sessions carry no principal, so they count as logged on while a device name
            ' is held; user sessions need an authenticated principal.
            If _loggedOnAsDevice Then
                Return Not String.IsNullOrEmpty(_currentUsername)
            Else
                Return _currentUser IsNot Nothing AndAlso _currentUser.Identity.IsAuthenticated
            End If
        End Get
    End Property

    Public ReadOnly Property IsApi As Boolean Implements ILicensingClient.IsApi
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean Implements ILicensingClient.IsConnected
        Get
            ' TcpClient.Connected reports the state as of the last socket operation, so a dropped
            ' link can still read True until the next send or receive fails.
            Return _dalClient IsNot Nothing AndAlso _dalClient.Connected
        End Get
    End Property

    Public ReadOnly Property IsRegistered() As Boolean Implements ILicensingClient.IsRegistered
        Get
            ' A registration flagged as forced counts as not registered. In that case the two
            ' dates read Date.MinValue, RegistrationWarning and both primary/secondary checks read
            ' False, and RegistrationForced reads True.
            Return (_zalnevelRegistration IsNot Nothing) AndAlso Not _zalnevelRegistration.RegistrationForced
        End Get
    End Property

    Public ReadOnly Property NextRegistrationDate() As Date Implements ILicensingClient.NextRegistrationDate
        Get
            If IsRegistered Then
                Return _zalnevelRegistration.NextRegistrationDate
            Else
                Return Date.MinValue
            End If
        End Get
    End Property

    Public ReadOnly Property ForceRegistrationDate() As Date Implements ILicensingClient.ForceRegistrationDate
        Get
            If IsRegistered Then
                Return _zalnevelRegistration.ForcedRegistrationDate
            Else
                Return Date.MinValue
            End If
        End Get
    End Property

    Public ReadOnly Property RegistrationWarning() As Boolean Implements ILicensingClient.RegistrationWarning
        Get
            Return IsRegistered AndAlso _zalnevelRegistration.RegistrationWarning
        End Get
    End Property

    Public ReadOnly Property RegistrationForced() As Boolean Implements ILicensingClient.RegistrationForced
        Get
            ' True both when no registration has arrived in a connect or register reply and when
            ' the one received is forced.
            Return Not IsRegistered OrElse _zalnevelRegistration.RegistrationForced
        End Get
    End Property

    Public ReadOnly Property IsRegisteredPrimary As Boolean Implements ILicensingClient.IsRegisteredPrimary
        Get
            Return IsRegistered AndAlso _zalnevelRegistration.IsPrimaryRegistration
        End Get
    End Property

    Public ReadOnly Property IsRegisteredSecondary As Boolean Implements ILicensingClient.IsRegisteredSecondary
        Get
            Return IsRegistered AndAlso Not _zalnevelRegistration.IsPrimaryRegistration
        End Get
    End Property

    Public ReadOnly Property IsDisconnecting() As Boolean Implements ILicensingClient.IsDisconnecting
        Get
            Return _disconnecting
        End Get
    End Property

    Public ReadOnly Property HasDatabaseFailoverPartner() As Boolean Implements ILicensingClient.HasDatabaseFailoverPartner
        Get
            ' Before a logon has produced a connection string there is nothing to inspect, so the
            ' answer is False. Afterwards the builder reports a Failover Partner only if
            ' ProcessLoginResponseStepTwo wrote one from the server's reply.
            If String.IsNullOrEmpty(_connectionString) Then
                Return False
            End If

            Return Not String.IsNullOrEmpty(New SqlConnectionStringBuilder(_connectionString).FailoverPartner)
        End Get
    End Property

    Public ReadOnly Property ForceFormClose() As Boolean Implements ILicensingClient.ForceFormClose
        Get
            ' Tracks _disconnecting, which is True only while Disconnect runs or while a server
            ' logout or lost network is being reported, so forms can tell a forced close from a
            ' user close.
            Return IsDisconnecting
        End Get
    End Property

    Public ReadOnly Property DatabaseAndServerVersionsAreCompatible() As Boolean Implements ILicensingClient.DatabaseAndServerVersionsAreCompatible
        Get
            ' Only major and minor must match; build and revision are ignored. For example
            ' database 10.2.7 with server 10.2.1 is compatible, while 10.3.0 with 10.2.1 is not.
            ' Without a database version the answer is False.
            If _zalnevelLicense.DatabaseVersion IsNot Nothing Then
                Return (_zalnevelLicense.DatabaseVersion.Major = _zalnevelLicense.ServerVersion.Major) AndAlso (_zalnevelLicense.DatabaseVersion.Minor = _zalnevelLicense.ServerVersion.Minor)
            End If

            Return False
        End Get
    End Property

    Public ReadOnly Property DatabaseServerVersionDescription() As String Implements ILicensingClient.DatabaseServerVersionDescription
        Get
            Return _zalnevelLicense.DatabaseServerVersionDescription
        End Get
    End Property

    Public ReadOnly Property IsDatabaseOurInstall() As Boolean Implements ILicensingClient.IsDatabaseOurInstall
        Get
            Return _zalnevelLicense.DatabaseServerIsOurInstall
        End Get
    End Property

    Public ReadOnly Property ForcePasswordChange() As Boolean Implements ILicensingClient.ForcePasswordChange
        Get
            'true if current password is > 90 days old   
            If _currentUser IsNot Nothing Then
                ' The age is measured in local time; a password last changed 91 days ago forces a
                ' change even when the logon flag is False. DirectCast requires the identity to be
                ' a ZalnevelIdentity and throws InvalidCastException otherwise.
                Dim passwordChanged As DateTime = DirectCast(_currentUser.Identity, ZalnevelIdentity).PasswordLastChanged
                If (DateTime.Now.Subtract(passwordChanged).TotalDays > 90) Then
                    Return True
                End If
            End If

            ' Otherwise the flag set at logon, when the password equalled the username, decides. A
            ' successful password change clears it.
            Return _forcePasswordChange
        End Get

    End Property

#End Region ' Properties

#Region " Connection "

    ''' <summary>
    ''' Loads the server address and port for licensing communication.
    ''' </summary>
    Private Sub LoadZalnevelLicensingConfiguration()

        ' Defaults are assigned before the configuration is opened, so Finally always has values
        ' to check. There is no Catch, so a failure opening the configuration still propagates out
        ' of the constructor once Finally has run.
        _dalHostAddress = String.Empty
        _dalPort = Licensing.DefaultServerPort
        Try
            Dim config = GetZalnevelConfig()
            Dim addressSetting = config.AppSettings.Settings("PCLSAddress")
            Dim portSetting = config.AppSettings.Settings("PCLSPort")

            If addressSetting IsNot Nothing Then
                _dalHostAddress = addressSetting.Value
            End If
            ' Integer.TryParse writes 0 into _dalPort when it fails, so the explicit reset
            ' restores the default. For example, a value of "abc" yields the default port, and a
            ' missing setting leaves the default untouched. A parsed 0 or negative number is
            ' caught by the check in Finally.
            If portSetting IsNot Nothing AndAlso Integer.TryParse(portSetting.Value, _dalPort) = False Then
                _dalPort = Licensing.DefaultServerPort
            End If
        Finally
            ' If we don't have a server host name, we can assume it is our local machine. If we
            ' have no port number, use the default. This was added to support cleaning the
            ' configuration for beta release candidates.
            If String.IsNullOrEmpty(_dalHostAddress) Then
                ' An empty host becomes this computer's name, so a cleared configuration connects
                ' to a server on the local machine.
                _dalHostAddress = Environment.MachineName
            End If
            If _dalPort < 1 Then
                _dalPort = Licensing.DefaultServerPort
            End If
        End Try
    End Sub

    Private Function GetZalnevelConfig() As System.Configuration.Configuration
        ' Looks for the executable in the current working directory first. When it is not there,
        ' the path is redirected to the Client folder under Program Files. OpenExeConfiguration
        ' then opens that executable's .config file, which LoadZalnevelLicensingConfiguration
        ' reads and LogDatabaseIdChanges writes back.
        Dim zalnevelExePath = Path.Combine(Directory.GetCurrentDirectory(), "Zalnevel.exe")
        If Not File.Exists(zalnevelExePath) Then
            Dim progfiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            progfiles = Path.Combine(progfiles, "Zalnevel\Client")
            If Not zalnevelExePath.StartsWith(progfiles) Then
                zalnevelExePath = Path.Combine(progfiles, "Zalnevel.exe")
            End If
        End If
        Return ConfigurationManager.OpenExeConfiguration(zalnevelExePath)
    End Function

    ''' <summary>
    ''' Attempts to connect to the licensing server for the current licensing client. You should always check
    ''' the remoteEndPoint property before assuming that you are connected to a Zalnevel licensing server.
    ''' </summary>
    Public Function Connect() As Boolean Implements ILicensingClient.Connect
        ' An open connection returns at once, so calling Connect again neither resets the session
        ' nor clears the user.
        If IsConnected Then
            Return True
        End If

        ' The timer measures the whole handshake, and its elapsed time is logged on both the
        ' success and the failure path below.
        _logger.StartTimer()

        ' A new socket starts with no authenticated user; any logon has to be repeated over it.
        _currentUser = Nothing

        ' Connect to the licensing server
        _dalClient = New TcpClient With {.ExclusiveAddressUse = True, .NoDelay = True, .ReceiveTimeout = Constants.NetworkReceiveTimeout, .SendTimeout = Constants.NetworkSendTimeout}

        ' This blocks until the socket connects and throws a SocketException on failure. That
        ' happens before the Try, so no dispatcher is created and IsConnected stays False.
        _dalClient.Connect(_dalHostAddress, _dalPort)

        ' If a '_dalClient' has been created successfully, initialize the MessageDispatcher
        _dispatcher = New MessageDispatcher(_dalClient, AddressOf ProcessResponseEventCallback)

        ' Send the connect command, indicating that a pairing of servers information is required as well.
        ' A failed connect closes the connection and its dispatcher before the error goes on.
        Try
            ' The connect reply carries the license, the registration, the server banner and the
            ' client's external address. ProcessConnectResponse stores them, and later requests
            ' depend on them, for example LocalEndPointAddress and ServerVersion. SendMessage
            ' itself throws on Error, Logout or Kick replies, which sends control into the Catch.
            Dim connectResponseMessage = SendMessage(New GatekeeperMessage(MessageType.Connect, "2"), True)
            ProcessConnectResponse(connectResponseMessage)
        Catch
            Disconnect()
            Throw
        End Try

        ' A non-empty banner is taken as proof of a usable server. Only then is the database id
        ' comparison run and True returned; otherwise the socket stays open but Connect reports
        ' False.
        If Not String.IsNullOrEmpty(_serverBanner) Then
            LogDatabaseIdChanges()
            _logger.WriteToLog($"Legacy Connect Duration: {_logger.ElapsedTime}")

            Return True
        Else
            _logger.WriteToLog($"Legacy Connect Duration: {_logger.ElapsedTime}")
        End If

        Return False
    End Function

    ''' <summary>
    ''' Disconnects from the licensing server or gateway
    ''' </summary>
    Public Sub Disconnect() Implements ILicensingClient.Disconnect
        Try
            ' The flag stays raised for the whole teardown, so IsDisconnecting and ForceFormClose
            ' read True for any handler that runs meanwhile. Finally lowers it again.
            _disconnecting = True

            ' Handled appropriately
            If IsLoggedOn Then
                ' The logout message goes out while the dispatcher still exists; after the next
                ' two steps there would be no channel left to send it on.
                Logout()
            End If

            ' Disconnect if we are currently connected.
            If _dispatcher IsNot Nothing Then
                ' The dispatcher is stopped before the socket is closed and disposed. Any
                ' exception from these steps is swallowed by the empty Catch.
                _dispatcher.Disconnect()
            End If

            If _dalClient IsNot Nothing Then
                _dalClient.Close()
                _dalClient.Dispose()
            End If

        Catch

        Finally
            ' Finally always drops the user, dispatcher, socket and both connection strings
            ' whatever failed above. Afterwards IsConnected reads False and a later Connect builds
            ' everything anew. The banner, license and registration are not cleared here and keep
            ' their last values.
            _currentUser = Nothing
            _dispatcher = Nothing
            _dalClient = Nothing
            _connectionString = String.Empty
            _connectionStringForReporting = String.Empty
            _disconnecting = False
        End Try
    End Sub

    Public Sub Logon(username As String, password As String) Implements ILicensingClient.Logon
        If String.IsNullOrEmpty(username) Then
            Throw New ArgumentNullException(NameOf(username))
        End If

        ' If the client is not connected and Connect returns False, the whole body is skipped.
        ' Logon then returns without an exception and without a logged-on user, so callers have to
        ' check IsLoggedOn.
        If IsConnected OrElse Connect() Then
            _logger.StartTimer()

            ' Device mode, the remembered username and the forced-change flag are reset before the
            ' exchange, so a failed attempt never leaves an earlier device session or flag in
            ' effect.
            _loggedOnAsDevice = False

            _currentUsername = String.Empty

            _forcePasswordChange = False

            ' Step One: Send the logon information. The server will check the username/password information given against the current _
            ' salting token to see if everything matches up.

            ' Send the login credentials. The client sends the machine name so that
            ' the client log table doesn't reject this based on not knowing the host name.
            Dim requestObject As New MessageTypes.LogonRequest With {
                    .Username = username,
                    .Password = password,
                    .MachineName = Environment.MachineName
                }

            ' Step one either returns LoginFailed with the reason in Content, or returns a
            ' LogonResponse. ProcessLoginResponseStepOne mixes that response's salt into the
            ' password hash.
            Dim response = SendMessage(New GatekeeperMessage(MessageType.LoginStepOne, LicensingHelper.SerializeMessageContent(requestObject), LocalEndPointAddress), True)

            ' Step Two: If the server reports a success at login it will provide the new Salting Token to salt the hashed _
            ' login information. The Enhanced Password must be re-calculated, then Hashed, then sent to the Server, _
            ' this is the Enhanced Second Hash.

            If response.Type = MessageType.LoginFailed Then
                _logger.WriteToLog($"Legacy Logon Duration: {_logger.ElapsedTime}")
                Throw New UnauthorizedAccessException(response.Content)
            Else
                ' A deserialization or hashing failure inside step-one processing is only reported
                ' through ErrorEncountered and yields Nothing. The check below turns that into an
                ' ApplicationException.
                Dim hashedBytes = ProcessLoginResponseStepOne(response, password)

                If hashedBytes Is Nothing OrElse hashedBytes.Length = 0 Then
                    _logger.WriteToLog($"Legacy Logon Duration: {_logger.ElapsedTime}")
                    Throw New ApplicationException("Unexpected hash error at step one")
                End If

                ' The server will compare the Enhanced Second Hash against the shadow hashed password stored in the database, _
                ' this is automatically salted by the previous Enhanced Second Hash comparison.

                ' Send the hashed login information to the server for final review.
                requestObject = New MessageTypes.LogonRequest With {
                        .Username = username,
                        .PasswordBytes = hashedBytes,
                        .MachineName = Environment.MachineName,
                        .MachineDateTime = DateTime.Now
                    }

                If Not String.IsNullOrEmpty(Environment.UserDomainName) Then requestObject.LoggedOnUsername = Environment.UserDomainName & "\"
                requestObject.LoggedOnUsername &= Environment.UserName

                ' Step two sends only the salted hash, not the plain password, together with the
                ' Windows logon name and the local clock.
                Dim stepTwoResponse = SendMessage(New GatekeeperMessage(MessageType.LoginStepTwo, LicensingHelper.SerializeMessageContent(requestObject), LocalEndPointAddress), True)

                If stepTwoResponse.Type = MessageType.LoginFailed Then
                    _logger.WriteToLog($"Legacy Logon Duration: {_logger.ElapsedTime}")
                    Throw New UnauthorizedAccessException(stepTwoResponse.Content)
                End If

                ' If everything goes right, a connection string is built for the server, along with a _
                ' connection string for Reporting.

                ' This will exit with a success on receiving a valid connection string otherwise _
                ' the call will throw an exception if the credentials are not validated by the server. _
                ' The client should catch those.
                ProcessLoginResponseStepTwo(stepTwoResponse)

                ' Step-two processing swallows its own errors, so a malformed reply leaves
                ' _currentUser Nothing and Logon ends without an exception. The username is
                ' recorded only for an authenticated principal.
                If _currentUser IsNot Nothing AndAlso _currentUser.Identity.IsAuthenticated Then
                    ' The next line compares username and password ignoring case; for example user
                    ' "Admin" with password "admin" sets the forced-change flag that
                    ' ForcePasswordChange reports.
                    _currentUsername = username

                    ' Check for forced password change
                    _forcePasswordChange = String.Equals(username, password, StringComparison.CurrentCultureIgnoreCase)
                End If

                _logger.WriteToLog($"Legacy Logon Duration: {_logger.ElapsedTime}")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-checks the credentials of the person already logged on without replacing the session. It
    ''' runs the same two-step salted-hash exchange with the ReLogin message types, but never writes
    ''' _currentUser, the username or the connection strings. Failures come back as a
    ''' ReLoginResponse instead of exceptions; only the argument checks and errors thrown by
    ''' SendMessage escape.
    ''' </summary>
    Public Function ReLogin(userName As String, password As String) As MessageTypes.ReLoginResponse Implements ILicensingClient.ReLogin

        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentNullException(NameOf(username))
        End If
        If String.IsNullOrEmpty(password) Then
            Throw New ArgumentNullException(NameOf(password))
        End If

        ' An unreachable server is reported in the result rather than thrown.
        If Not IsConnected AndAlso Not Connect() Then
            Return GetReLoginResponse(False, "Unable to Connect to Licensing Server.")
        End If

        ' Clearing device mode here means IsLoggedOn afterwards judges by the principal alone,
        ' even if the session was a device session.
        _loggedOnAsDevice = False

        _forcePasswordChange = False

        'Send the login credentials. The client sends the machine name so that _
        'the client log table doesn't reject this based on not knowing the host name.
        Dim requestObject As New MessageTypes.LogonRequest With {
                .Username = userName,
                .Password = password,
                .MachineName = Environment.MachineName
            }

        Dim response = SendMessage(New GatekeeperMessage(MessageType.ReLoginStepOne, LicensingHelper.SerializeMessageContent(requestObject), LocalEndPointAddress), True)

        If response.Type = MessageType.LoginFailed Then
            Return GetReLoginResponse(False, response.Content)
        Else


            ' A salt that cannot be read yields Nothing from step-one processing, which the next
            ' check turns into a failure result.
            Dim hashedBytes As Byte() = ProcessLoginResponseStepOne(response, password)

            If hashedBytes Is Nothing OrElse hashedBytes.Length = 0 Then
                Return GetReLoginResponse(False, "Unexpected hash error at step one.")
            End If


            'Send the hashed login information to the server. This sends enhanced authentication ID.
            requestObject = New MessageTypes.LogonRequest With {
                    .Username = userName,
                    .PasswordBytes = hashedBytes
                }

            If Not String.IsNullOrEmpty(Environment.UserDomainName) Then requestObject.LoggedOnUsername = Environment.UserDomainName & "\"
            requestObject.LoggedOnUsername &= Environment.UserName


            ' These fields are set after the object is built, but the request ends up with the
            ' same fields as Logon's step two.
            requestObject.MachineName = Environment.MachineName
            requestObject.MachineDateTime = DateTime.Now

            Dim stepTwoResponse = SendMessage(New GatekeeperMessage(MessageType.ReLoginStepTwo, LicensingHelper.SerializeMessageContent(requestObject), LocalEndPointAddress), True)


            If stepTwoResponse.Type = MessageType.LoginFailed Then
                Return GetReLoginResponse(False, stepTwoResponse.Content)
            Else

                Dim responseContent() As Byte = stepTwoResponse.RawContent

                ' An empty step-two body is treated like wrong credentials and returns the same
                ' message as a name mismatch.
                If responseContent IsNot Nothing AndAlso responseContent.Length > 0 Then
                    Dim logonResponse = LicensingHelper.DeserializeMessageContent(Of MessageTypes.LogonResponse)(responseContent)
                    ' A reconnect clears the current user, and then no name matches
                    If _currentUser IsNot Nothing AndAlso _currentUser.Identity.Name = logonResponse.UserPrincipal.Identity.Name Then
                        Return GetReLoginResponse(True, "")
                    Else
                        Return GetReLoginResponse(False, "Login failed; username and/or password is incorrect.")
                    End If

                Else
                    Return GetReLoginResponse(False, "Login failed; username and/or password is incorrect.")
                End If


            End If

        End If

    End Function

    ''' <summary>
    ''' Used to create Re-login message
    ''' </summary>
    Private Function GetReLoginResponse(isSuccess As Boolean, errMessage As String) As MessageTypes.ReLoginResponse
        Return New MessageTypes.ReLoginResponse(isSuccess, errMessage)
    End Function

    ''' <summary>
    ''' Device logon is a single exchange: the device id and description travel as username and
    ''' password. The reply's Content, when it holds "~", carries the device name and connection
    ''' string that ProcessDeviceLoginResponse stores. Device mode is switched on only after the
    ''' failure check passes.
    ''' </summary>
    Public Sub LogonAsDevice(deviceId As String, description As String) Implements ILicensingClient.LogonAsDevice
        If String.IsNullOrEmpty(deviceId) Then
            Throw New ArgumentNullException(NameOf(deviceId))
        End If

        ' As in Logon, a False result from Connect skips the body silently.
        If IsConnected OrElse Connect() Then
            ' Receives the connections strings needed to connect to the system.

            _loggedOnAsDevice = False

            _currentUsername = String.Empty

            _forcePasswordChange = False

            ' Send the authentication information (device name and password)
            ' The client sends the machine name so that
            ' the client log table doesn't reject this based on not knowing the host name.
            Dim requestObject As New MessageTypes.LogonRequest With {
                .Username = deviceId,
                .Password = description
            }

            If Not String.IsNullOrEmpty(Environment.UserDomainName) Then requestObject.LoggedOnUsername = Environment.UserDomainName & "\"
            requestObject.LoggedOnUsername &= Environment.UserName

            requestObject.MachineName = Environment.MachineName

            requestObject.MachineDateTime = DateTime.Now
            Dim response = SendMessage(New GatekeeperMessage(MessageType.LoginAsDevice, LicensingHelper.SerializeMessageContent(requestObject), LocalEndPointAddress), True)

            ' The reply is parsed before its type is checked; a LoginFailed reply then throws
            ' below with the server's reason.
            ProcessDeviceLoginResponse(response)

            If response.Type = MessageType.LoginFailed Then
                Throw New UnauthorizedAccessException(response.Content)
            End If

            ' From here IsLoggedOn depends only on the device name stored by
            ' ProcessDeviceLoginResponse.
            _loggedOnAsDevice = True
        End If
    End Sub

    Public Sub Logout() Implements ILicensingClient.Logout
        Try
            If IsConnected Then
                ' The logout is sent without waiting for an answer. Finally clears the username
                ' and principal even if sending throws. The connection strings and the device flag
                ' are left as they are.
                SendMessage(New GatekeeperMessage(MessageType.Logout, String.Empty))
            End If
        Finally
            _currentUsername = String.Empty
            _currentUser = Nothing
        End Try
    End Sub

    Public Function ChangePassword(oldPassword As String, newPassword As String) As Boolean Implements ILicensingClient.ChangePassword
        ' Only a user session with an authenticated principal can change its own password; the
        ' private overload does the hashing and the exchange.
        If _currentUser Is Nothing OrElse Not _currentUser.Identity.IsAuthenticated Then
            Throw New InvalidOperationException("Not authenticated")
        End If

        If String.IsNullOrEmpty(oldPassword) Then
            Throw New ArgumentNullException(NameOf(oldPassword))
        End If

        If String.IsNullOrEmpty(newPassword) Then
            Throw New ArgumentNullException(NameOf(newPassword))
        End If

        ' The check is plain string equality, so passwords differing only in case count as
        ' different.
        If oldPassword = newPassword Then
            Throw New ArgumentException("Old and new passwords cannot be the same")
        End If

        Return ChangePassword(DirectCast(_currentUser.Identity, ZalnevelIdentity).ZalnevelUserId, oldPassword, newPassword)
    End Function

    Public Sub RegisterZalnevel(password As String) Implements ILicensingClient.RegisterZalnevel
        If String.IsNullOrEmpty(password) Then
            Throw New ArgumentNullException(NameOf(password))
        End If

        ' The reply is deserialized into the registration state, which drives IsRegistered, the
        ' registration dates and the warning flags.
        Dim response = SendMessage(New GatekeeperMessage(MessageType.Register, password, LocalEndPointAddress), True)
        ProcessRegistrationUpdate(response)
        If response.Type = MessageType.[Error] Then
            Throw New InvalidOperationException(response.Content)
        End If
    End Sub

    ''' <summary>
    ''' Reset Password function
    ''' </summary>
    ''' <param name="username">User Name</param>
    ''' <returns>True if Successful or Failure</returns>
    ''' <remarks></remarks>
    Public Function ResetPassword(username As String) As Boolean Implements ILicensingClient.ResetPassword
        If String.IsNullOrEmpty(username) Then
            Throw New ArgumentNullException(NameOf(username))
        End If

        ' A logged-on session cannot request a reset and gets False without any server call.
        If IsLoggedOn Then Return False

        ' The lowercased username, for example "Admin" becoming "admin", is hashed with a fresh
        ' salt, and the salt and hash travel alongside the plain name. The request list therefore
        ' holds four items: name, machine name, salt and hash.
        Dim hashData = HashStringWithNewSalt(username.ToLower())

        _passwordChanged = False

        Dim requestBody As New ArrayList(4) From {
            username,
            Environment.MachineName,
            hashData.SaltBytes,
            hashData.HashBytes
        }

        Dim response = SendMessage(New GatekeeperMessage(MessageType.ResetPassword, LicensingHelper.SerializeMessageContent(requestBody), LocalEndPointAddress), True)

        ' ProcessResetPassword reads the first reply byte into _passwordChanged, which is the only
        ' channel for the outcome.
        ProcessResetPassword(response)

        If _passwordChanged Then
            ' The flag is cleared after reading, so the next call starts from False regardless of
            ' this result.
            _passwordChanged = False
            Return True
        End If

        Return False
    End Function

    Public Function ResetPassword(username As String, securityQuestionAnswer1 As String, securityQuestionAnswer2 As String) As Boolean Implements ILicensingClient.ResetPassword
        If String.IsNullOrEmpty(username) Then
            Throw New ArgumentNullException(NameOf(username))
        End If
        If String.IsNullOrEmpty(securityQuestionAnswer1) Then
            Throw New ArgumentNullException(NameOf(securityQuestionAnswer1))
        End If
        If String.IsNullOrEmpty(securityQuestionAnswer2) Then
            Throw New ArgumentNullException(NameOf(securityQuestionAnswer2))
        End If

        ' This overload also refuses device sessions. It sends six items: the same four as the
        ' other overload followed by the two answers.
        If _loggedOnAsDevice OrElse IsLoggedOn Then Return False

        Dim hashInfo = HashStringWithNewSalt(username.ToLower())

        _passwordChanged = False

        Dim requestBody As New ArrayList(6) From {
            username,
            Environment.MachineName,
            hashInfo.SaltBytes,
            hashInfo.HashBytes,
            securityQuestionAnswer1,
            securityQuestionAnswer2
        }

        Dim response = SendMessage(New GatekeeperMessage(MessageType.ResetPassword, LicensingHelper.SerializeMessageContent(requestBody), LocalEndPointAddress), True)

        ProcessResetPassword(response)

        If _passwordChanged Then
            _passwordChanged = False
            Return True
        End If

        Return False
    End Function

    Public Function UpdateSecurityQuestionsAndAnswers(password As String,
                                                      securityQuestionId1 As Integer,
                                                      securityQuestionAnswer1 As String,
                                                      securityQuestionId2 As Integer,
                                                      securityQuestionAnswer2 As String) As Boolean Implements ILicensingClient.UpdateSecurityQuestionsAndAnswers

        If String.IsNullOrEmpty(password) Then
            Throw New ArgumentNullException(NameOf(password))
        End If
        If securityQuestionId1 < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(securityQuestionId1))
        End If
        If String.IsNullOrEmpty(securityQuestionAnswer1) Then
            Throw New ArgumentNullException(NameOf(securityQuestionAnswer1))
        End If
        If securityQuestionId2 < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(securityQuestionId2))
        End If
        If String.IsNullOrEmpty(securityQuestionAnswer2) Then
            Throw New ArgumentNullException(NameOf(securityQuestionAnswer2))
        End If

        ' Only a user session may change its questions; device sessions and anonymous callers get
        ' False.
        If _loggedOnAsDevice OrElse Not IsLoggedOn Then Return False

        ' The user's stored password salt is read through ZalnevelUserInfo with the logon
        ' connection string, so this needs a completed logon.
        _passwordChanged = False

        ' get storage data
        Dim userInfo As ZalnevelUserInfo = GetZalnevelUserInfo(_currentUsername)

        ' update hash with new salt from storage data
        Dim enhancedPasswordHash As SaltAndHash = HashPasswordWithExistingSalt(userInfo.CurrentPasswordSalt, password)

        ' request change
        Dim requestBody As New ArrayList() From {
            _currentUsername,
            Environment.MachineName,
            enhancedPasswordHash.HashBytes,
            securityQuestionId1,
            securityQuestionAnswer1,
            securityQuestionId2,
            securityQuestionAnswer2
        }
        ' The password is hashed with the salt already stored for the user rather than a fresh
        ' one. The reply is read like a reset, and its first byte decides success.
        Dim response = SendMessage(New GatekeeperMessage(MessageType.UpdateSecurityQuestions, LicensingHelper.SerializeMessageContent(requestBody), LocalEndPointAddress), True)

        ProcessResetPassword(response)

        If _passwordChanged Then
            _passwordChanged = False
            Return True
        End If

        Return False
    End Function


    Public Function GetIKN() As String Implements ILicensingClient.GetIKN

        ' The reply body is deserialized directly to a String; nothing is cached on the client.
        Dim response = SendMessage(New GatekeeperMessage(MessageType.ServerIKN, String.Empty, LocalEndPointAddress), True)

        Return ProcessServerIKNResponse(response)
    End Function


    Public Function DeleteResetCode(userName As String) As Boolean Implements ILicensingClient.DeleteResetCode
        If String.IsNullOrEmpty(userName) Then
            ' An empty name is rejected as out of range. The reply is deserialized straight to a
            ' Boolean, as are the other single-value lookups below.
            Throw New ArgumentOutOfRangeException(NameOf(userName))
        End If

        Dim response = SendMessage(New GatekeeperMessage(MessageType.DeleteResetCode, LicensingHelper.SerializeMessageContent(userName), LocalEndPointAddress), True)

        Return ProcessDeleteResetCodeResponse(response)
    End Function

    Public Function GetResetCode(userName As String) As ArrayList Implements ILicensingClient.GetResetCode
        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentOutOfRangeException(NameOf(userName))
        End If

        ' The reply is returned as the raw deserialized ArrayList; its layout is defined by the
        ' server.
        Dim response = SendMessage(New GatekeeperMessage(MessageType.GetResetCode, LicensingHelper.SerializeMessageContent(userName), LocalEndPointAddress), True)

        Return ProcessGetResetCodeResponse(response)
    End Function

    Public Function GetOptionsDefaultValueByDescription(description As String) As String Implements ILicensingClient.GetOptionsDefaultValueByDescription
        If String.IsNullOrEmpty(description) Then
            Throw New ArgumentOutOfRangeException(NameOf(description))
        End If

        Dim response = SendMessage(New GatekeeperMessage(MessageType.OptionsDefaultValue, LicensingHelper.SerializeMessageContent(description), LocalEndPointAddress), True)

        Return ProcessOptionsDefaultValueResponse(response)
    End Function

    Public Function GetLastLoggedInSchoolName(zalnevelUserId As Integer) As String Implements ILicensingClient.GetLastLoggedInSchoolName
        ' Ids below 1 are rejected here, while the password methods accept 0.
        If zalnevelUserId < 1 Then
            Throw New ArgumentOutOfRangeException(NameOf(zalnevelUserId))
        End If

        Dim response = SendMessage(New GatekeeperMessage(MessageType.LastLoggedInSchoolName, LicensingHelper.SerializeMessageContent(zalnevelUserId), LocalEndPointAddress), True)

        Return ProcessLastLoggedInSchoolNameResponse(response)
    End Function

    Public Function SaveResetCode(zalnevelUserId As Integer, salt As String, encryptedPassword As String, serverTime As Date) As Boolean Implements ILicensingClient.SaveResetCode
        If zalnevelUserId < 1 Then
            Throw New ArgumentOutOfRangeException(NameOf(zalnevelUserId))
        End If
        If String.IsNullOrEmpty(salt) Then
            Throw New ArgumentOutOfRangeException(NameOf(salt))
        End If
        If String.IsNullOrEmpty(encryptedPassword) Then
            Throw New ArgumentOutOfRangeException(NameOf(encryptedPassword))
        End If
        ' The server time may be no earlier than yesterday. For example, if today is the 10th, a
        ' time on the 9th passes and one on the 8th throws. Later dates are not limited.
        If serverTime.Date < (Today.Date.AddDays(-1)) Then
            Throw New ArgumentOutOfRangeException(NameOf(serverTime))
        End If

        ' The request list order is id, salt, encrypted password and time.
        Dim requestBody As New ArrayList() From {
              zalnevelUserId,
              salt,
              encryptedPassword,
              serverTime
        }
        Dim reply = SendMessage(New GatekeeperMessage(MessageType.SaveResetCode, LicensingHelper.SerializeMessageContent(requestBody), LocalEndPointAddress), True)

        Return ProcessResetCodeResponse(reply)
    End Function

    Public Function GetServerTime() As Date Implements ILicensingClient.GetServerTime
        ' The reply is deserialized to a Date exactly as the server sent it, with no time-zone
        ' handling on the client.
        Dim reply = SendMessage(New GatekeeperMessage(MessageType.GetServerTime, String.Empty, LocalEndPointAddress), True)
        Return ProcessGetServerTime(reply)
    End Function

    Public Function GetZalnevelUserId(userName As String) As Integer Implements ILicensingClient.GetZalnevelUserId
        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentOutOfRangeException(NameOf(userName))
        End If
        Dim reply = SendMessage(New GatekeeperMessage(MessageType.ZalnevelUserId, LicensingHelper.SerializeMessageContent(userName), LocalEndPointAddress), True)
        Return ProcessZalnevelUserId(reply)
    End Function

    Public Function GetDestinations(userName As String) As List(Of PasswordResetInfo) Implements ILicensingClient.GetDestinations
        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentOutOfRangeException(NameOf(userName))
        End If
        Dim reply = SendMessage(New GatekeeperMessage(MessageType.ResetDestinations, LicensingHelper.SerializeMessageContent(userName), LocalEndPointAddress), True)
        Return ProcessResetDestinations(reply)
    End Function

    Public Function HasResetCode(userName As String) As Boolean Implements ILicensingClient.HasResetCode
        If String.IsNullOrEmpty(userName) Then
            Throw New ArgumentOutOfRangeException(NameOf(userName))
        End If
        Dim reply = SendMessage(New GatekeeperMessage(MessageType.HasResetCode, LicensingHelper.SerializeMessageContent(userName), LocalEndPointAddress), True)
        Return ProcessHasResetCode(reply)
    End Function

    Private Function HashStringWithNewSalt(plainTextToHash As String) As SaltAndHash
        'Hash Password and read into bytes
        Dim hashObject = New ClientPasswordHash(plainTextToHash)
        ' Salt and hash are cloned before ClearBytes wipes the hash object's own arrays, so the
        ' returned pair survives the wipe.
        Dim enhancedPasswordHash = New SaltAndHash(CType(hashObject.SaltBytes.Clone(), Byte()), CType(hashObject.HashBytes.Clone(), Byte()))
        hashObject.ClearBytes()
        Return enhancedPasswordHash
    End Function

    Private Function HashPasswordWithExistingSalt(salt() As Byte, plainTextPassword As String) As SaltAndHash
        Dim clientPasswordHash = New ClientPasswordHash()
        ' Rehashing with an existing salt reproduces a stored hash whenever the plain text
        ' matches; the password-history check and the security-question update both compare hashes
        ' this way.
        Dim enhancedPasswordHash = New SaltAndHash(salt, clientPasswordHash.HashPassword(salt, plainTextPassword))
        clientPasswordHash.ClearBytes()
        Return enhancedPasswordHash
    End Function

    Public Function ResetPassword(zalnevelUserId As Integer) As Boolean Implements ILicensingClient.ResetPassword
        ' Id 0 passes here. The Nothing pair sends the private overload into its reset branch,
        ' which hashes the username instead of a password.
        If zalnevelUserId < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(zalnevelUserId))
        End If
        Return ChangePassword(zalnevelUserId, Nothing, Nothing)
    End Function

    Private Function ChangePassword(zalnevelUserId As Integer, oldPassword As String, newPassword As String) As Boolean
        If zalnevelUserId < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(zalnevelUserId))
        End If
        ' Exactly one of the two passwords being empty is rejected. Both empty selects a reset,
        ' and both present selects a change.
        If (String.IsNullOrEmpty(oldPassword) AndAlso Not String.IsNullOrEmpty(newPassword)) OrElse (Not String.IsNullOrEmpty(oldPassword) AndAlso String.IsNullOrEmpty(newPassword)) Then
            Throw New ArgumentException()
        End If

        _passwordChanged = False
        Dim requestBody As New ArrayList() From {
            zalnevelUserId.ToString(),
            Environment.MachineName
        }

        ' ZalnevelUserInfo reads the user's name, current salt and password history through
        ' ConnectionString, so a logon must have produced one.
        Dim userInfo As ZalnevelUserInfo = GetZalnevelUserInfo(zalnevelUserId)

        Dim enhancedPasswordHash As SaltAndHash

        ' Reset branch: the lowercased user name is hashed with a new salt. The request then holds
        ' four items: id, machine name, salt and hash.
        If String.IsNullOrEmpty(oldPassword) Then
            enhancedPasswordHash = HashStringWithNewSalt(userInfo.ZalnevelUserName.ToLower())
            requestBody.Add(enhancedPasswordHash.SaltBytes)
            requestBody.Add(enhancedPasswordHash.HashBytes)
        Else
            ' Change branch: the plain old and new passwords come first, then the old password
            ' hashed with the current salt, then the new password's fresh salt and hash.
            requestBody.Add(oldPassword)
            requestBody.Add(newPassword)

            'HashOldPassword
            enhancedPasswordHash = HashPasswordWithExistingSalt(userInfo.CurrentPasswordSalt, oldPassword)
            requestBody.Add(enhancedPasswordHash.HashBytes)

            'HashNewPassword
            enhancedPasswordHash = HashStringWithNewSalt(newPassword)
            requestBody.Add(enhancedPasswordHash.SaltBytes)
            requestBody.Add(enhancedPasswordHash.HashBytes)

            ' One Boolean per history entry records whether the new password rehashed with that
            ' entry's salt matches the stored hash. For example, three history entries give a
            ' request of 2 + 2 + 1 + 2 + 3 = 10 items.
            For Each enhancedPasswordHashItem In userInfo.PasswordHistory
                enhancedPasswordHash = HashPasswordWithExistingSalt(enhancedPasswordHashItem.SaltBytes, newPassword)
                Dim newHash = Convert.ToBase64String(enhancedPasswordHash.HashBytes)
                Dim oldHash = Convert.ToBase64String(enhancedPasswordHashItem.HashBytes)

                requestBody.Add(newHash.Equals(oldHash, StringComparison.Ordinal))
            Next
        End If



        Dim response = SendMessage(New GatekeeperMessage(MessageType.ChangePassword, LicensingHelper.SerializeMessageContent(requestBody), LocalEndPointAddress), True)

        ProcessChangePassword(response)
        ' A successful change also clears the forced-change flag, so ForcePasswordChange falls
        ' back to the password-age rule alone.
        If _passwordChanged AndAlso _forcePasswordChange Then
            _forcePasswordChange = False
        End If

        Return _passwordChanged
    End Function


    Public Function UnlockUser(zalnevelUserId As Integer) As Boolean Implements ILicensingClient.UnlockUser
        If zalnevelUserId < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(zalnevelUserId))
        End If

        If ServerVersion < New Version("10.2.2.1") Then Return False

        _userUnlocked = False

        Dim requestBody As New ArrayList() From {
            zalnevelUserId.ToString(),
            Environment.MachineName
        }

        Dim response = SendMessage(New GatekeeperMessage(MessageType.UnlockUser, LicensingHelper.SerializeMessageContent(requestBody), LocalEndPointAddress), True)

        ' The outcome arrives only through _userUnlocked, set from the first reply byte.
        ProcessUnlockUser(response)

        Return _userUnlocked
    End Function

    Public Function StatusUpdate(isLockScreenVisible As Boolean) As Boolean Implements ILicensingClient.StatusUpdate
        ' Always True; the argument is ignored and the server is not contacted.
        Return True
    End Function

#End Region ' Connection

#Region " Licensing Batching "
    Public Function GetBackupFileList() As ArrayList Implements ILicensingClient.GetBackupFileList
        ' The list is cleared first, so an empty or undeserializable reply returns Nothing instead
        ' of a previous result.
        _backupFileList = Nothing

        Dim response = SendMessage(New GatekeeperMessage(MessageType.BackupList, String.Empty), True)

        ProcessBackupList(response)

        Return _backupFileList
    End Function

    Public Function GetListOfClientFiles() As List(Of MessageTypes.FileList) Implements ILicensingClient.GetListOfClientFiles
        _serverFileList = Nothing

        Dim response = SendMessage(New GatekeeperMessage(MessageType.FileList, String.Empty), True)
        ProcessFileListResponse(response)

        ' The shared ArrayList is copied into a typed list and then emptied. Callers always get a
        ' list, which is empty when the server sent nothing.
        Dim fileLists As New List(Of MessageTypes.FileList)
        If _serverFileList IsNot Nothing Then

            For Each fileItem As MessageTypes.FileList In _serverFileList
                fileLists.Add(fileItem)
            Next
            _serverFileList.Clear()
        End If

        Return fileLists

    End Function


    Public Function GetListOfClientFilesThatNeedUpdating(Optional writeToLog As Boolean = False) As List(Of MessageTypes.FileList) Implements ILicensingClient.GetListOfClientFilesThatNeedUpdating
        ' This method and GetListOfClientFiles share _serverFileList, so resetting it first keeps
        ' an earlier result from being compared.
        _serverFileList = Nothing

        ' temp storage for the client side crc's
        _clientFileChecksums = New Dictionary(Of String, UInt32)

        ' start thread running and go hang so that we don't block the RequestFileList response
        _clientFilesChecksumEvent = New ManualResetEvent(False)
        ' The work item fills _clientFileChecksums while this thread waits on the server reply.
        ' The two meet only at WaitOne, after which the dictionary is read with no further
        ' locking.
        ThreadPool.QueueUserWorkItem(AddressOf ClientFileChecksumsThreadProc)

        ' retrieve the list from the server, this will queue the messages that are needed
        Dim message = SendMessage(New GatekeeperMessage(MessageType.FileList, String.Empty), True)
        ProcessFileListResponse(message)

        ' In this case the method returns before WaitOne, and the checksum work item finishes in
        ' the background.
        If _serverFileList Is Nothing Then

            ' if server returned an error then we return an empty list
            Return New List(Of MessageTypes.FileList)

        End If

        ' wait for client file checksum's to be collected
        _clientFilesChecksumEvent.WaitOne()

        ' The extra log is written only when the caller asks for it and logging was enabled at
        ' construction; ServerHasUpdates asks for it on every check.
        If writeToLog AndAlso _isLogEnabled Then

            ' just dump these here
            Dim serverFileLog = New StringBuilder(20000)
            serverFileLog.AppendLine("ServerFileList Start")
            For Each fileItem As MessageTypes.FileList In _serverFileList
                serverFileLog.AppendLine($"    {fileItem.Checksum} {fileItem.Filename}")
            Next

            _logger.WriteToLog(serverFileLog.ToString())
            _logger.WriteToLog("ServerFileList End")

            Dim clientFileLog = New StringBuilder(20000)
            clientFileLog.AppendLine("ClientFileList Start")
            For Each key In _clientFileChecksums.Keys
                clientFileLog.AppendLine($"    {_clientFileChecksums(key)} {key}")
            Next
            _logger.WriteToLog(clientFileLog.ToString())
            _logger.WriteToLog("ClientFileList End")
        End If

        ' find the files that need transfer
        Dim fileManagement = New FileManagement()
        ' The comparison itself is done by FileManagement, which receives the server list, the
        ' local checksums and the installation id from the current license.
        Return fileManagement.GetListOfClientFilesThatNeedUpdating(_serverFileList, _clientFileChecksums, _zalnevelLicense.InstallationId)

    End Function

    Private Sub ClientFileChecksumsThreadProc(state As Object)

        Try
            ' calculate the checksums
            Dim installDirectory = My.Application.Info.DirectoryPath
            ' The trailing backslash is removed so that the same directory string serves both as
            ' the folder to scan and as the base passed to the helper.
            If installDirectory.EndsWith("\") Then
                installDirectory = installDirectory.TrimEnd("\"c)
            End If


            ' recursively process files in the directory path and all subdirectory path
            ' and store the crc checksum in _clientFileChecksums
            DownloadHelper.ProcessFileHashesInDirectory(installDirectory, _clientFileChecksums, installDirectory)
        Catch ex As Exception
        Finally
            ' Set runs in Finally even when hashing throws, so the waiting request never blocks
            ' forever. The swallowed error then just leaves fewer local checksums to compare.
            If _clientFilesChecksumEvent IsNot Nothing Then
                _clientFilesChecksumEvent.Set()
            End If
        End Try

    End Sub

    Public Sub DownloadServerBasedClientInstallFile(filename As String) Implements ILicensingClient.DownloadServerBasedClientInstallFile
        If String.IsNullOrEmpty(filename) Then
            Throw New ArgumentNullException(NameOf(filename))
        End If

        ' The reply's Content is the local path of the received file; ProcessFileResponse extracts
        ' it when it is a client-install zip.
        Dim reply = SendMessage(New GatekeeperMessage(MessageType.FileTransfer, filename), True)

        ProcessFileResponse(reply)
    End Sub

    Public Function DownloadDatabaseBackupFile(filename As String, targetFilePath As String) As String Implements ILicensingClient.DownloadDatabaseBackupFile
        If String.IsNullOrEmpty(filename) Then
            Throw New ArgumentNullException(NameOf(filename))
        End If

        If String.IsNullOrEmpty(targetFilePath) Then
            Throw New ArgumentNullException(NameOf(targetFilePath))
        End If

        _downloadedDatabaseBackupFile = String.Empty
        ' The target directory is set through the FileTransfer type for the duration of this one
        ' download and is emptied again on the normal path after the reply.
        FileTransfer.TargetDirectory = targetFilePath

        Dim reply = SendMessage(New GatekeeperMessage(MessageType.DatabaseBackupTransferDownload, filename), True)

        ' An empty file name in the reply throws here; otherwise the name becomes the method's
        ' result.
        ProcessDownloadedDatabaseBackup(reply)

        Dim retFilename = _downloadedDatabaseBackupFile
        _downloadedDatabaseBackupFile = String.Empty
        FileTransfer.TargetDirectory = String.Empty

        Return retFilename
    End Function

    Public Sub UploadDatabaseBackupFile(filename As String) Implements ILicensingClient.UploadDatabaseBackupFile
        ' Only the existence of the local file is checked before the name is handed to the
        ' dispatcher as the message content.
        If Not File.Exists(filename) Then
            Throw New FileNotFoundException("Database backup file not found", filename)
        End If

        Dim reply = SendMessage(New GatekeeperMessage(MessageType.DatabaseBackupTransferUpload, filename), True)

        If reply.Type = MessageType.[Error] Then
            Throw New ApplicationException(reply.Content)
        End If
    End Sub

    Public Sub UploadClientUpdate(filename As String) Implements ILicensingClient.UploadClientUpdate
        If String.IsNullOrEmpty(filename) Then
            Throw New ArgumentNullException(NameOf(filename))
        End If

        If Not File.Exists(filename) Then
            Throw New FileNotFoundException("Client update file not found", filename)
        End If

        ' Progress events are switched on for this upload only, and Finally switches them off
        ' whether the upload succeeds or throws.
        Try
            ' fire events for the progress bar
            RaiseFileTransferProgressEvents = True

            Dim reply = SendMessage(New GatekeeperMessage(MessageType.ClientUpdateFileUpload, filename), True)

            If reply.Type = MessageType.[Error] Then
                Throw New ApplicationException(reply.Content)
            End If
        Finally
            RaiseFileTransferProgressEvents = False
        End Try
    End Sub


    ' warning - this can take a long time...
    Public Sub NotifyServerUpdateUploadComplete() Implements ILicensingClient.NotifyServerUpdateUploadComplete
        ' The server's completion reply is awaited, so this call lasts as long as the server takes
        ' to finish its side.
        Dim reply = SendMessage(New GatekeeperMessage(MessageType.ClientUpdateComplete, String.Empty), True)

        If reply.Type = MessageType.[Error] Then
            Throw New ApplicationException(reply.Content)
        End If
    End Sub

    ''' <summary>
    ''' Retrieves the current user list from the LLS.
    ''' </summary>
    ''' <returns>Array of logged in users</returns>
    ''' <remarks>
    ''' The user list actually has more data but is almost pointless outside of the use of the gatekeeper. 
    ''' </remarks>
    Public Function GetLoggedOnUserList() As ArrayList Implements ILicensingClient.GetLoggedOnUserList

        Dim users As ArrayList = Nothing
        ' The whole list arrives as one serialized body and is deserialized directly from the raw
        ' bytes.
        Dim serialContent() As Byte = SendMessage(New GatekeeperMessage(MessageType.LoggedOnUserList, String.Empty), True).RawContent

        If serialContent IsNot Nothing AndAlso serialContent.Length > 0 Then
            Try
                users = LicensingHelper.DeserializeMessageContent(Of ArrayList)(serialContent)
            Catch ex As Exception
                RaiseEvent ErrorEncountered(New Runtime.Serialization.SerializationException("Unexpected error deserializing logged on user list response", ex))
            End Try
        End If

        ' Nothing comes back both for an empty reply and for a body that failed to deserialize;
        ' the latter is also raised through ErrorEncountered.
        Return users
    End Function
#End Region 'Licensing Batching

#Region " Public Methods "

    Public Sub ChangeSchool(schoolIdToChangeTo As Integer) Implements ILicensingClient.ChangeSchool
        If schoolIdToChangeTo > 0 Then
            ' The id travels as the four bytes from BitConverter, which are little-endian on
            ' common hardware; for example 5 becomes 05 00 00 00.
            Dim message = SendMessage(New GatekeeperMessage(MessageType.SchoolChanged, BitConverter.GetBytes(schoolIdToChangeTo)), True)
            ProcessSchoolChange(message)
            ' The new id is stored only after the reply's school token has been deserialized, so
            ' the token and SchoolID stay consistent.
            If message.Type <> MessageType.[Error] Then
                _schoolId = schoolIdToChangeTo
            End If

        Else
            ' Any id of 0 or below deselects the school without contacting the server. The license
            ' properties then answer from the organization flags, and the old school token stays
            ' in memory.
            _schoolId = -1
        End If
    End Sub


    Public Function GetRegistrationCodeNumber() As String Implements ILicensingClient.GetRegistrationCodeNumber
        Dim retCode = String.Empty

        Dim response = SendMessage(New GatekeeperMessage(MessageType.CodeNumber, String.Empty), True)

        ' Only a reply of type CodeNumber counts; any other type yields an empty string.
        If response.Type = MessageType.CodeNumber Then
            retCode = response.Content
            If String.IsNullOrEmpty(retCode) Then retCode = String.Empty
        End If

        Return retCode
    End Function

    Public Function GetSecurityQuestionListAndAnsweredQuestions(username As String) As MessageTypes.SecurityQuestionList Implements ILicensingClient.GetSecurityQuestionListAndAnsweredQuestions

        Dim response = SendMessage(New GatekeeperMessage(MessageType.SecurityQuestionsList, username), True)

        ' The reply is deserialized without a type check; a missing body fails inside the
        ' deserializer.
        Return LicensingHelper.DeserializeMessageContent(Of MessageTypes.SecurityQuestionList)(response.RawContent)
    End Function

    Public Function GetSchoolTokenInformation() As ArrayList Implements ILicensingClient.GetSchoolTokenInformation
        ' The table is cleared before the request because ProcessSchoolLicenseList uses
        ' Dictionary.Add, which throws on a key already present.
        _licensedModules.Clear()

        _schoolTokenList = Nothing

        Dim response = SendMessage(New GatekeeperMessage(MessageType.SchoolLicenseList, String.Empty), True)

        ProcessSchoolLicenseList(response)

        Return _schoolTokenList
    End Function

    Public Function BackupDatabase() As ArrayList Implements ILicensingClient.BackupDatabase

        ' set up for the client display
        _backupFileList = Nothing

        ' send the backup message
        Dim response = SendMessage(New GatekeeperMessage(MessageType.DatabaseBackup, String.Empty), True)

        ProcessBackupList(response)

        Return _backupFileList

    End Function

    Public Sub RestoreDatabase(backupFileToRestore As String) Implements ILicensingClient.RestoreDatabase

        Dim response = SendMessage(New GatekeeperMessage(MessageType.DatabaseRestore, backupFileToRestore), True)

        ' No return value on success, just set the exception if we have errors
        If Not String.IsNullOrEmpty(response.Content) Then
            Throw New ApplicationException(response.Content)
        End If

    End Sub

    Public Sub InitializeBackupManager() Implements ILicensingClient.InitializeBackupManager

        ' nothing coming back from the server as this is async
        SendMessage(New GatekeeperMessage(MessageType.InitializeBackupManager, String.Empty))

    End Sub

    Public Function RunRepair() As String Implements ILicensingClient.RunRepair
        _repairResponse = String.Empty

        Dim message = SendMessage(New GatekeeperMessage(MessageType.Repair, String.Empty), True)

        ProcessRepairResponse(message)

        ' The repair text is the raw Content of the reply and is reset to empty at the start of
        ' each call.
        Return _repairResponse
    End Function

    Public Sub NetworkAvailabilityChanged(sender As Object, e As NetworkAvailableEventArgs) Implements ILicensingClient.NetworkAvailabilityChanged
        ' Only the loss of the network is acted on; regaining it changes nothing.
        If e.IsNetworkAvailable Then
            Return
        End If

        ' When both the licensing server and the database server are on this computer, losing the
        ' network does not affect them, so the session is kept.
        If LicensingServerIsLocal() AndAlso DatabaseServerIsLocal() Then
            Return
        End If

        Try
            _disconnecting = True

            ' The event is raised while _disconnecting is True, so handlers see IsDisconnecting
            ' and ForceFormClose as True. Disconnect in Finally then tears everything down even if
            ' a handler throws.
            RaiseEvent Disconnected("Your network connection is no longer available.")

        Catch
        Finally
            Disconnect()
        End Try
    End Sub

    Private Shared Function GetLocalAddressList() As List(Of String)
        ' The list of names that denote this computer is lowercased where it comes from the
        ' machine, so callers compare with lowercased input.
        Return New List(Of String) From {
            ".", "127.0.0.1", "loopback", "(local)", Environment.MachineName.ToLower(), My.Computer.Name.ToLower()
        }
    End Function

    Private Function LicensingServerIsLocal() As Boolean
        If String.IsNullOrEmpty(_dalHostAddress) OrElse _dalHostAddress.StartsWith("lpc") Then Return True

        Return GetLocalAddressList().Contains(_dalHostAddress.ToLower())
    End Function

    Private Function DatabaseServerIsLocal() As Boolean
        ' The database host is the Data Source of the logon connection string. Before a logon that
        ' string is empty, so the database is treated as local.
        Dim databaseHostAddress = New SqlConnectionStringBuilder(_connectionString).DataSource
        If String.IsNullOrEmpty(databaseHostAddress) OrElse databaseHostAddress.StartsWith("lpc") Then Return True

        Return GetLocalAddressList().Contains(databaseHostAddress.ToLower())
    End Function

    Public Sub UpdateTokenUsage(modifiedTokens As ArrayList) Implements ILicensingClient.UpdateTokenUsage
        Dim response = SendMessage(New GatekeeperMessage(MessageType.TokenUsageUpdate, LicensingHelper.SerializeMessageContent(modifiedTokens), LocalEndPointAddress), True)

        ' The updated license is copied into the Gatekeeper.
        ProcessLicenseUpdate(response)
    End Sub

    Public Sub UpdateLicenseInformation(installKey As String, tokenKey As String) Implements ILicensingClient.UpdateLicenseInformation
        ' The two keys are sent as a two-item ArrayList in the order install key, token key, and
        ' the reply is handled exactly like a token usage update.
        Dim updateKeys = New ArrayList(2) From {
            installKey,
            tokenKey
        }

        Dim response = SendMessage(New GatekeeperMessage(MessageType.LicenseUpdate, LicensingHelper.SerializeMessageContent(updateKeys), LocalEndPointAddress), True)

        ' The updated license is copied into the Gatekeeper.
        ProcessLicenseUpdate(response)
    End Sub

    Private Function GetZalnevelUserInfo(zalnevelUserId As Integer) As ZalnevelUserInfo
        ' Both overloads read user data through the logon connection string, so they fail before a
        ' logon has set it.
        Return New ZalnevelUserInfo(zalnevelUserId, ConnectionString)
    End Function

    Private Function GetZalnevelUserInfo(userName As String) As ZalnevelUserInfo
        Return New ZalnevelUserInfo(userName, ConnectionString)
    End Function

    ''' <summary>
    ''' Kicks the user indicated by the endpoint string from the licensing server.  The message to the user to alert the user of the
    ''' arbitrary disconnect is the message value. If you don't want to supply a message, use String.Empty.
    ''' </summary>
    ''' <param name="endPoint">The endpoint string to indicate who to kick</param>
    ''' <param name="message">A message to send</param>
    Public Sub KickUser(endPoint As String, message As String) Implements ILicensingClient.KickUser
        If String.IsNullOrEmpty(endPoint) Then
            Throw New ArgumentNullException(NameOf(endPoint))
        End If

        Dim kickRequestPayload As New MessageTypes.KickUserRequest With {
            .ClientEndPoint = endPoint,
            .MessageFromKicker = message
        }

        ' The kick is sent without waiting for an answer; an empty message is passed through
        ' unchanged.
        SendMessage(New GatekeeperMessage(MessageType.Kick, LicensingHelper.SerializeMessageContent(kickRequestPayload)))
    End Sub

    Public Sub MessageUser(endPoint As String, message As String) Implements ILicensingClient.MessageUser
        ' Always throws; this client offers no user messaging.
        Throw New NotImplementedException()
    End Sub

#End Region ' Public Methods

#Region " Private Methods "

    Private Sub ProcessConnectResponse(response As GatekeeperMessage)
        If response Is Nothing Then
            Throw New ArgumentNullException(NameOf(response))
        End If

        Dim responseContent() As Byte = response.RawContent
        If responseContent IsNot Nothing AndAlso responseContent.Length > 0 Then
            Try
                ' A failure to deserialize is raised as an ErrorEncountered event instead of
                ' thrown. The license, registration, banner and address then keep their previous
                ' values.
                Dim connectResponse = LicensingHelper.DeserializeMessageContent(Of MessageTypes.ConnectResponse)(responseContent)
                _zalnevelLicense = connectResponse.ZalnevelLicense
                _zalnevelRegistration = connectResponse.ZalnevelRegistration
                _serverBanner = connectResponse.ServerBanner
                _clientExternalAddress = connectResponse.ClientExternalAddress

                ' to modify the MessageDispatcher's LocalEndPointBytes property
                If (_clientExternalAddress?.Length > 0) Then
                    ' Only a non-empty external address is handed to the dispatcher; otherwise it
                    ' keeps the bytes it had before.
                    _dispatcher.LocalEndPointBytes = _clientExternalAddress
                End If

            Catch ex As Exception
                RaiseEvent ErrorEncountered(New Runtime.Serialization.SerializationException("Unexpected error deserializing connect response", ex))
            End Try
        End If
    End Sub

    Private Sub ProcessFileResponse(response As GatekeeperMessage)

        ' check args
        If response Is Nothing Then
            Throw New ArgumentNullException("response")
        End If

        ' Replies of any other type are ignored.
        If response.Type <> MessageType.FileTransfer Then
            Return
        End If

        ' content is the filename
        Dim filename = response.Content

        ' only expecting to receive zip files from the server for the Client as part of a client update
        If filename.Contains("ClientInstall\") AndAlso filename.ToLower().EndsWith(".zip") Then

            ' the zip will be saved in a good place, so unzip it
            Dim extractDirectory = Path.GetDirectoryName(response.Content)
            Using zipArchive = ZipFile.Read(response.Content)
                For Each entry As ZipEntry In zipArchive
                    ' Each entry is extracted only if its full path stays under the folder holding
                    ' the zip. For example, an entry "lib\a.dll" resolves inside and is extracted,
                    ' while "..\a.dll" resolves one level up and is skipped. Existing files are
                    ' overwritten without prompting.
                    If IsPathInsideDirectory(extractDirectory, entry.FileName) Then
                        entry.Extract(extractDirectory, ExtractExistingFileAction.OverwriteSilently)
                    End If
                Next
            End Using

            ' delete the zip file post install
            File.Delete(response.Content)

        End If

    End Sub


    Private Shared Function IsPathInsideDirectory(baseDirectory As String, relativePath As String) As Boolean
        Try
            ' An empty base resolves to the current directory. Appending the separator keeps a
            ' sibling such as "C:\ClientX" from matching the base "C:\Client".
            Dim basePath = Path.GetFullPath(If(String.IsNullOrEmpty(baseDirectory), ".", baseDirectory))
            If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                basePath &= Path.DirectorySeparatorChar
            End If
            Dim targetPath = Path.GetFullPath(Path.Combine(basePath, relativePath))
            ' The comparison ignores case, as Windows paths do. Any exception while resolving the
            ' path counts as outside.
            Return targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Sub ProcessKickMessage(response As GatekeeperMessage)

        If response Is Nothing Then

            Throw New ArgumentNullException(NameOf(response))

        End If

        ' Kicked is raised with the kicker's message. This method does not close the connection
        ' itself.
        RaiseEvent Kicked(response.Content)

    End Sub

    Private Sub ProcessSchoolChange(response As GatekeeperMessage)
        If response Is Nothing Then Throw New ArgumentNullException(NameOf(response))
        If response.RawContent Is Nothing Then Throw New ArgumentOutOfRangeException(NameOf(response))

        ' The whole reply body becomes the new school token; a missing body is rejected before
        ' deserialization.
        _schoolToken = LicensingHelper.DeserializeMessageContent(Of MessageTypes.SchoolChangedResponse)(response.RawContent)

    End Sub

    Private Sub ProcessLicenseUpdate(response As GatekeeperMessage)
        If response Is Nothing Then Throw New ArgumentNullException(NameOf(response))
        If response.RawContent Is Nothing Then Throw New ArgumentOutOfRangeException(NameOf(response))

        Dim tokenInfo As ArrayList = LicensingHelper.DeserializeMessageContent(Of ArrayList)(response.RawContent)
        ' Element 0 must be the program license and element 1 the school token; DirectCast throws
        ' if the order or the types differ.
        _zalnevelLicense = DirectCast(tokenInfo(0), MessageTypes.ProgramLicense)
        _schoolToken = DirectCast(tokenInfo(1), MessageTypes.SchoolChangedResponse)
    End Sub

    Private Sub ProcessSchoolLicenseList(response As GatekeeperMessage)
        If response Is Nothing Then Throw New ArgumentNullException(NameOf(response))
        If response.RawContent Is Nothing Then Throw New ArgumentOutOfRangeException(NameOf(response))

        Dim schoolTokens = LicensingHelper.DeserializeMessageContent(Of MessageTypes.SchoolLicenseList)(response.RawContent)

        _zalnevelLicense = schoolTokens.ZalnevelLicense

        ' Save the module licensing information so that the client does not have to do a server trip to do a check
        ' on module status.
        For Each moduleLicenseInfo As MessageTypes.ModuleLicense In schoolTokens.LicensedModules
            ' One entry per module token type feeds GetPurchasedTokenCount.
            _licensedModules.Add(moduleLicenseInfo.TokenType, moduleLicenseInfo)
        Next

        ' Save this for display in the object manager (clsHelpAbout) along with the module information. 
        _schoolTokenList = schoolTokens.SchoolTokenList

    End Sub

    Private Function ProcessServerIKNResponse(response As GatekeeperMessage) As String
        Return LicensingHelper.DeserializeMessageContent(Of String)(response.RawContent)
    End Function

    Private Function ProcessDeleteResetCodeResponse(response As GatekeeperMessage) As Boolean
        Return LicensingHelper.DeserializeMessageContent(Of Boolean)(response.RawContent)
    End Function

    Private Function ProcessGetResetCodeResponse(response As GatekeeperMessage) As ArrayList
        Return LicensingHelper.DeserializeMessageContent(Of ArrayList)(response.RawContent)
    End Function

    Private Function ProcessOptionsDefaultValueResponse(response As GatekeeperMessage) As String
        Return LicensingHelper.DeserializeMessageContent(Of String)(response.RawContent)
    End Function

    Private Function ProcessLastLoggedInSchoolNameResponse(response As GatekeeperMessage) As String
        Return LicensingHelper.DeserializeMessageContent(Of String)(response.RawContent)
    End Function

    Private Function ProcessResetCodeResponse(response As GatekeeperMessage) As Boolean
        Return LicensingHelper.DeserializeMessageContent(Of Boolean)(response.RawContent)
    End Function

    Private Function ProcessGetServerTime(response As GatekeeperMessage) As Date
        Return LicensingHelper.DeserializeMessageContent(Of Date)(response.RawContent)
    End Function

    Private Function ProcessZalnevelUserId(response As GatekeeperMessage) As Integer
        Return LicensingHelper.DeserializeMessageContent(Of Integer)(response.RawContent)
    End Function

    Private Function ProcessResetDestinations(response As GatekeeperMessage) As List(Of PasswordResetInfo)
        Return LicensingHelper.DeserializeMessageContent(Of List(Of PasswordResetInfo))(response.RawContent)
    End Function

    Private Function ProcessHasResetCode(response As GatekeeperMessage) As Boolean
        Return LicensingHelper.DeserializeMessageContent(Of Boolean)(response.RawContent)
    End Function


    Private Sub ProcessChangePassword(response As GatekeeperMessage)
        'The information is stored in a byte array with a 
        '0 element indicating true or false and the remaining elements indicating the index of the field that failed
        _passwordChanged = BitConverter.ToBoolean(response.RawContent, 0)
    End Sub

    Private Sub ProcessResetPassword(response As GatekeeperMessage)
        'The information is stored in a byte array with a 
        '0 element indicating true or false and the remaining elements indicating the index of the field that failed
        _passwordChanged = BitConverter.ToBoolean(response.RawContent, 0)
    End Sub

    Private Sub ProcessUnlockUser(response As GatekeeperMessage)
        ' The byte array holds a true or false response
        _userUnlocked = BitConverter.ToBoolean(response.RawContent, 0)
    End Sub

    Private Sub ProcessRepairResponse(response As GatekeeperMessage)
        _repairResponse = response.Content
    End Sub

    Private Sub ProcessRegistrationUpdate(response As GatekeeperMessage)
        ' The registration object is replaced whatever the reply type, so IsRegistered and the
        ' dates follow the last register reply.
        _zalnevelRegistration = LicensingHelper.DeserializeMessageContent(Of MessageTypes.ProgramRegistration)(response.RawContent)
    End Sub

    Private Sub ProcessFileListResponse(response As GatekeeperMessage)

        If response Is Nothing Then

            Throw New ArgumentNullException(NameOf(response))

        End If

        Dim responseContent() As Byte = response.RawContent
        ' An empty body leaves _serverFileList Nothing, which the callers treat as "no list".
        If responseContent IsNot Nothing AndAlso responseContent.Length > 0 Then
            Try

                _serverFileList = LicensingHelper.DeserializeMessageContent(Of ArrayList)(responseContent)
            Catch ex As Exception
                RaiseEvent ErrorEncountered(New Runtime.Serialization.SerializationException("Unexpected error deserializing file list response", ex))
            End Try
        End If

    End Sub

    Private Sub ProcessBackupList(response As GatekeeperMessage)

        If response Is Nothing Then

            Throw New ArgumentNullException(NameOf(response))

        End If

        Dim responseContent() As Byte = response.RawContent
        ' An empty body leaves _backupFileList Nothing, and both callers return that Nothing.
        If responseContent IsNot Nothing AndAlso responseContent.Length > 0 Then

            Try
                _backupFileList = LicensingHelper.DeserializeMessageContent(Of ArrayList)(responseContent)

            Catch ex As Exception
                RaiseEvent ErrorEncountered(New Runtime.Serialization.SerializationException("Unexpected error deserializing backup file list response", ex))
            End Try
        End If

    End Sub


    Private Sub ProcessDownloadedDatabaseBackup(response As GatekeeperMessage)
        If response Is Nothing Then
            Throw New ArgumentNullException(NameOf(response))
        End If

        ' A reply without a file name is an error, so the caller never returns an empty name from
        ' a completed download.
        If String.IsNullOrEmpty(response.Content) Then
            Throw New ArgumentException(NameOf(response))
        End If

        _downloadedDatabaseBackupFile = response.Content

    End Sub

    Private Function ProcessLoginResponseStepOne(response As GatekeeperMessage, plainTextPassword As String) As Byte()

        If response Is Nothing Then Throw New ArgumentNullException(NameOf(response))
        If String.IsNullOrEmpty(plainTextPassword) Then Throw New ArgumentNullException(NameOf(plainTextPassword))

        Dim hashedBytes() As Byte
        Try
            ' the salt is in the connection response message
            Dim loginResponse As MessageTypes.LogonResponse = LicensingHelper.DeserializeMessageContent(Of MessageTypes.LogonResponse)(response.RawContent)

            ' include the salt in with the password before the hash operation
            Dim enhancedPasswordHash As New ClientPasswordHash()

            ' hash the salt plus the plain password
            hashedBytes = enhancedPasswordHash.HashPassword(loginResponse.SaltBytes, plainTextPassword)

        Catch ex As Exception

            ' A failure clears the principal, raises ErrorEncountered and returns Nothing; both
            ' logon paths test for that Nothing.
            _currentUser = Nothing

            RaiseEvent ErrorEncountered(New Runtime.Serialization.SerializationException("Unexpected error deserializing login response at step one", ex))

            hashedBytes = Nothing

        End Try

        Return hashedBytes
    End Function

    Private Sub ProcessLoginResponseStepTwo(response As GatekeeperMessage)

        If response Is Nothing Then
            Throw New ArgumentNullException(NameOf(response))
        End If

        Dim responseContent() As Byte = response.RawContent
        If responseContent IsNot Nothing AndAlso responseContent.Length > 0 Then
            Try
                Dim loginResponse As MessageTypes.LogonResponse = LicensingHelper.DeserializeMessageContent(Of MessageTypes.LogonResponse)(responseContent)
                ' The principal is stored first; if building the connection strings later throws,
                ' the Catch clears it again, so a half-processed logon is never reported as logged
                ' on.
                _currentUser = loginResponse.UserPrincipal

                'Split datasource information of connection string into primary and failover partner string if either exist.
                Dim failOverPartner = String.Empty

                ' "tcp:" prefixes are stripped from both server names; for example "tcp:db1,1433"
                ' becomes "db1,1433".
                Dim connStringBuilder = New SqlConnectionStringBuilder(loginResponse.ConnectionString)

                'Detach Primary Server address
                Dim dataSource = connStringBuilder.DataSource.Replace("tcp:", String.Empty)

                'Detach Failover partner address
                If Not String.IsNullOrEmpty(connStringBuilder.FailoverPartner) Then
                    failOverPartner = connStringBuilder.FailoverPartner.Replace("tcp:", String.Empty)
                End If

                'set Primary Server Address in Datasource.
                connStringBuilder.DataSource = dataSource

                'If failOverPartner is not Null, reconstruct connection string accordingly and return appropriate value
                If Not String.IsNullOrEmpty(failOverPartner) Then
                    ' "dbmssocn" selects the TCP/IP network library. It is set only when a
                    ' failover partner exists, together with the cleaned partner name.
                    connStringBuilder.NetworkLibrary = "dbmssocn"
                    connStringBuilder.FailoverPartner = failOverPartner

                    If Not connStringBuilder.IntegratedSecurity Then

                        ' PersistSecurityInfo is turned on only for SQL logins, since integrated
                        ' logins carry no password in the string.
                        connStringBuilder.PersistSecurityInfo = True

                    End If
                End If

                ' The application name tells the two strings apart on the database server: the
                ' main one is written as "Client" here and the reporting one as "Reporting" below.
                connStringBuilder.ApplicationName = "Zalnevel v10 Client"

                _connectionString = connStringBuilder.ConnectionString

                ' Reporting
                If Not String.IsNullOrEmpty(loginResponse.ConnectionStringForReporting) Then

                    ' Without a separate reporting string, the main builder is reused, so the
                    ' reporting string equals the main one except for its application name.
                    connStringBuilder = New SqlConnectionStringBuilder(loginResponse.ConnectionStringForReporting)

                End If

                'set Primary Server Address in Datasource.
                connStringBuilder.DataSource = dataSource

                'If failOverPartner is not Null, reconstruct connection string accordingly and return appropriate value
                If Not String.IsNullOrEmpty(failOverPartner) Then
                    connStringBuilder.NetworkLibrary = "dbmssocn"
                    connStringBuilder.FailoverPartner = failOverPartner

                    If Not connStringBuilder.IntegratedSecurity Then

                        connStringBuilder.PersistSecurityInfo = True

                    End If
                End If

                connStringBuilder.ApplicationName = "Zalnevel v10 Reporting"

                _connectionStringForReporting = connStringBuilder.ConnectionString

            Catch ex As Exception
                ' Clearing the principal here is what makes Logon finish without a user, because
                ' the exception is not rethrown.
                _currentUser = Nothing
                RaiseEvent ErrorEncountered(New Runtime.Serialization.SerializationException("Unexpected error deserializing login response", ex))
            End Try
        End If
    End Sub

    Private Sub ProcessDeviceLoginResponse(response As GatekeeperMessage)

        If response Is Nothing Then
            Throw New ArgumentNullException(NameOf(response))
        End If

        ' Content of the form "name~connection" is split with empty parts removed. The first part
        ' becomes the device name and the second becomes the connection string, named "Check-In".
        ' Content without "~" leaves the state unchanged.
        If response.Content.Contains("~") Then
            Dim responseTokens() As String = response.Content.Split(New Char() {"~"c}, StringSplitOptions.RemoveEmptyEntries)

            ' First token is the device name
            _currentUsername = responseTokens(0)

            ' Second token is the connection string
            _connectionString = String.Empty
            _connectionStringForReporting = String.Empty
            ' Device sessions get no reporting string; it stays empty after the reset above.
            Dim connectionStringBuilder = New SqlConnectionStringBuilder(responseTokens(1)) With {
                    .ApplicationName = "Zalnevel v10 Check-In"
                }


            _connectionString = connectionStringBuilder.ConnectionString
        End If
    End Sub


    Private Sub ProcessLogout(reason As GatekeeperMessage)
        Try
            ' _disconnecting is raised before the event, so handlers see IsDisconnecting as True.
            ' An empty reason is replaced by a fixed text, and Disconnect runs in Finally even if
            ' a handler throws.
            _disconnecting = True
            If String.IsNullOrEmpty(reason.Content) Then
                RaiseEvent Disconnected("No reason specified; unexpected server shutdown")
            Else
                RaiseEvent Disconnected(reason.Content)
            End If
        Catch
        Finally
            Disconnect()
        End Try
    End Sub

    Private Sub SendMessage(message As GatekeeperMessage)
        ' The no-wait send needs an open connection and returns as soon as the dispatcher has
        ' taken the message.
        If Not IsConnected Then
            Throw New InvalidOperationException("Not connected")
        End If

        ' send message, but do not wait for response using the method defined in MessageDispatcher.vb
        _dispatcher.SendMessage(message)
    End Sub

    Private Function SendMessage(message As GatekeeperMessage, waitForResponse As Boolean) As GatekeeperMessage
        ' Every awaited request passes through here, so all of them share one rule for lost
        ' connections and server errors.
        If Not IsConnected Then
            Throw New InvalidOperationException("Not connected")
        End If

        ' send message and get response using the method defined in MessageDispatcher.vb
        Dim response = _dispatcher.SendMessage(message, waitForResponse)

        ' A Nothing reply from the dispatcher is treated as a lost connection.
        If response Is Nothing Then
            Throw New InvalidOperationException("Not connected")
        End If

        ' Do some intervening processing here
        Select Case response.Type
            ' A Logout reply raises Disconnected and tears the connection down before the check
            ' below throws.
            Case MessageType.Logout
                ProcessLogout(response)
                response = Nothing
            Case MessageType.Kick
                ' A Kick reply raises Kicked and is then turned into the same exception as a
                ' logout.
                ProcessKickMessage(response)
                response = Nothing
            Case MessageType.[Error]
                ' An Error reply becomes an ApplicationException carrying the server's text, so
                ' callers never receive a reply of type Error from here.
                Throw New ApplicationException(response.Content)
            Case MessageType.InformationMessage
                ' An information message raises its event but is still returned, so the caller's
                ' own type checks see InformationMessage instead of the type they expected.
                RaiseEvent InformationMessage(response.Content)
        End Select

        ' A logout or kick has ended the connection, so the callers get no response to read
        If response Is Nothing Then Throw New InvalidOperationException("Not connected")

        Return response
    End Function

    ''' <summary>
    ''' The dispatcher calls this for messages that arrive without a waiting request; only logout,
    ''' kick and information messages are acted on, and every other type is ignored.
    ''' </summary>
    Private Sub ProcessResponseEventCallback(response As GatekeeperMessage)
        Select Case response.Type
            Case MessageType.Logout
                ProcessLogout(response)
            Case MessageType.Kick
                ProcessKickMessage(response)

            Case MessageType.InformationMessage
                RaiseEvent InformationMessage(response.Content)

        End Select

    End Sub


#End Region ' Private Methods

#Region " IDisposable "

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disconnect runs only when disposing is True, so it sends a logout first if a user is
        ' logged on. The logger is disposed in either case.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If disposing Then
            Disconnect()
        End If

        If Not IsNothing(_logger) Then
            _logger.Dispose()
        End If
    End Sub

#End Region ' IDisposable

#Region " ServerHasUpdates "

    Private Sub FileTransferProgressChangedHandler(bytesSoFar As Long, bytesTotal As Long)
        ' Bridges the StreamHelper delegate to the public event; the delegate is installed only
        ' while RaiseFileTransferProgressEvents is True.
        RaiseEvent FileTransferProgressChanged(bytesSoFar, bytesTotal)
    End Sub


    ''' <summary>
    ''' Check for filesystem updates on the LLS. Updates consist of files in the ClientInstall folder that are out of date.
    ''' </summary>
    ''' <returns>True if there are recommended updates. False otherwise.</returns>
    Public Function ServerHasUpdates(forceCheck As Boolean) As Boolean Implements ILicensingClient.ServerHasUpdates

        ' Every failure, including a failed connect or a server error, is caught and reported as
        ' False, which callers cannot tell apart from "no updates".
        Try
            If Not IsConnected Then
                Connect()
            End If

            If Not forceCheck Then

                ' If we just checked for updates a little ago, don't waste the server's time
                If _lastLocalUpdateCheck > Date.MinValue Then

                    ' Non-forced checks are limited to one per minute, measured in UTC. For
                    ' example, after a check at 10:00:00 a call at 10:00:45 returns False without
                    ' contacting the server, and one at 10:01:05 runs. Forced checks neither read
                    ' nor update this timestamp.
                    If (Date.UtcNow.Subtract(_lastLocalUpdateCheck).TotalSeconds < 60) Then

                        ' Don't try again for 1 minute
                        Return False

                    End If

                End If

                _lastLocalUpdateCheck = Date.UtcNow

            End If

            ' Perform the update check
            Dim files = GetListOfClientFilesThatNeedUpdating(True)
            Dim updates = 0

            If files IsNot Nothing Then

                ' A Nothing list counts as zero updates.
                updates = files.Count

            End If

            ' return true if there are updates recommended
            Return updates <> 0
        Catch
            Return False
        End Try

    End Function


#End Region

#Region " Logging "

    Private Sub LogDatabaseIdChanges()
        ' Without a banner the connect is treated as failed, so there is no database id worth
        ' recording.
        If String.IsNullOrEmpty(_serverBanner) Then Return

        Dim enableLogging = False
        Dim config = GetZalnevelConfig()
        Dim lastDatabaseIdAppSetting = config.AppSettings.Settings("LastDatabaseID")
        ' The first run stores the database id and logs it. Later runs log and store again only
        ' when the id differs from the stored one, so each change of licensing server or database
        ' is logged once.
        If lastDatabaseIdAppSetting Is Nothing Then
            config.AppSettings.Settings.Add("LastDatabaseID", DatabaseId)
            enableLogging = True
        ElseIf lastDatabaseIdAppSetting.Value <> DatabaseId Then
            enableLogging = True
            lastDatabaseIdAppSetting.Value = DatabaseId
        End If
        If enableLogging Then
            Try
                ' A logging failure is swallowed so that the new id is still saved.
                _logger.WriteToLog($"Licensing server changed: ServerAddress=[{ServerAddress}] RemoteEndpoint=[{RemoteEndPoint}] DatabaseID=[{DatabaseId}]")
            Catch
            End Try
            ' The configuration is written back only when the id changed or was missing; an
            ' unchanged id leaves the file alone.
            config.Save()
        End If
    End Sub

#End Region

End Class
