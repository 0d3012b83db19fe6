' Implements ILicensingClient by posting request objects to a web licensing service through the
' Dal handed to the constructor, and keeps the licensing, connection and logon state that the rest
' of the client reads between calls. The constructor checks its arguments and calls Connect, which
' stores the program license and server banner and sets the connected flag that Logon and ReLogin
' require. Logon, LogonAsDevice and Logout move the instance between no logon, a user logon held
' in _currentUser and a device logon marked by _loggedOnAsDevice. A user logon also supplies the
' SQL connection strings that the password, security-question and repair methods read. Every
' service call goes through ServiceRequest, which turns a thrown exception or a non-200 HTTP
' status into Nothing plus an ErrorEncountered event that the class logs through its own handler.
' Interface members with no meaning for this client throw NotImplementedException or return fixed
' values.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Zalnevel.AwsService
Imports Zalnevel.AwsService.Api
Imports Zalnevel.DataTypes
Imports Zalnevel.DataTypes.Enumerations
Imports Zalnevel.MessageTypes
Imports Zalnevel.Security
Imports Newtonsoft.Json

''' <summary>Wraps the client API functionality in an <see cref="ILicensingClient"/> implementation.</summary>
<CLSCompliant(False)>
Public Class LicensingClientApi : Implements ILicensingClient

#Region " Member Variables and Constants "

    ' Members from parameters
    Private ReadOnly _lsDal As Dal
    ''' <summary>
    ''' Sent as IKN in every request built here; the constructor accepts only eight-digit values,
    ''' 10000000 through 99999999.
    ''' </summary>
    Private ReadOnly _ikn As Integer
    ''' <summary>
    ''' Returned unchanged by ServerPort; no request in this class reads it.
    ''' </summary>
    Private ReadOnly _dalPort As Integer
    ''' <summary>
    ''' Passed to the Logger as well, but the two file-list log writers also check it, so they build
    ''' no large StringBuilder text when logging is off.
    ''' </summary>
    Private ReadOnly _isLogEnabled As Boolean

    ' Members initialized in constructor
    Private _isInitialized As Boolean
    ''' <summary>
    ''' Set by ProcessLoginResponse after a user logon and cleared by Logout, Disconnect and a
    ''' failing ProcessLoginResponse. User-bound methods cast its Identity to ZalnevelIdentity to
    ''' read ZalnevelUserId.
    ''' </summary>
    Private _currentUser As ZalnevelPrincipal
    ''' <summary>
    ''' True only while Disconnect runs its logout; IsDisconnecting reports it.
    ''' </summary>
    Private _disconnecting As Boolean
    ''' <summary>
    ''' Starts as an empty ProgramLicense, so the license-derived properties dereference an object
    ''' rather than Nothing before Connect succeeds. Connect, UpdateLicenseInformation,
    ''' UpdateTokenUsage and GetSchoolTokenInformation each replace the whole object.
    ''' </summary>
    Private _zalnevelLicense As ProgramLicense = New ProgramLicense
    ''' <summary>
    ''' Connect treats an empty or Nothing banner as a failed connect, and LogDatabaseIdChanges does
    ''' nothing while it is empty.
    ''' </summary>
    Private _serverBanner As String
    ''' <summary>
    ''' Filled by a user logon or a device logon with ApplicationName rewritten, and emptied by
    ''' Disconnect. ZalnevelUserInfo reads the database through it in ChangePassword,
    ''' ResetPassword(Integer) and UpdateSecurityQuestionsAndAnswers, so those need a logon first.
    ''' </summary>
    Private _connectionString As String
    Private _connectionStringForReporting As String
    ''' <summary>
    ''' Integer.MinValue until ChangeSchool runs, and -1 after a failed or non-positive change. Any
    ''' value below 1 makes the LicensedFor properties answer with the organization-level flags.
    ''' </summary>
    Private _schoolId As Integer = Integer.MinValue
    ''' <summary>
    ''' Per-school license answer. It stays Nothing until ChangeSchool, UpdateLicenseInformation or
    ''' UpdateTokenUsage sets it, and a failed ChangeSchool sets it back to Nothing.
    ''' </summary>
    Private _schoolToken As SchoolChangedResponse
    ''' <summary>
    ''' While true, IsLoggedOn looks only at _currentUsername, and Logout and StatusUpdate send user
    ''' id -1 instead of a real user id.
    ''' </summary>
    Private _loggedOnAsDevice As Boolean ' Indicates if JustCheckIn is Logged on.
    ''' <summary>
    ''' Holds the logon name for a user logon, or the name the service returns for a device logon;
    ''' ChangePassword and UpdateSecurityQuestionsAndAnswers send it as UserName.
    ''' </summary>
    Private _currentUsername As String = String.Empty
    ''' <summary>
    ''' UTC time of the last unforced ServerHasUpdates check. MinValue means no check has run yet,
    ''' which turns the 600-second throttle off.
    ''' </summary>
    Private _lastLocalUpdateCheck As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Created anew by each GetListOfClientFilesThatNeedUpdating call. The worker sets it in a
    ''' Finally block, so the waiting caller is released even when hashing throws.
    ''' </summary>
    Private _clientFilesChecksumEvent As ManualResetEvent
    ''' <summary>
    ''' Filled on a thread-pool thread by ClientFileChecksumsThreadProc; read only after the event
    ''' above has been waited on.
    ''' </summary>
    Private _clientFileChecksums As Dictionary(Of String, UInt32)
    ''' <summary>
    ''' Maps each server file name to its download URI. It is rebuilt only when the server returns
    ''' one or more files, so an empty or failed listing leaves the previous map, or Nothing.
    ''' </summary>
    Private _updateFileUriLookup As Dictionary(Of String, String)
    ''' <summary>
    ''' Set at Logon when the password equals the user name; cleared by a successful ChangePassword,
    ''' by LogonAsDevice and by ReLogin.
    ''' </summary>
    Private _forcePasswordChange As Boolean
    Private ReadOnly _logger As Logger
    ''' <summary>
    ''' Keyed by module token type. GetSchoolTokenInformation clears and refills it and
    ''' GetPurchasedTokenCount reads it, so every count is 0 until that method has run.
    ''' </summary>
    Private ReadOnly _licensedModules As Dictionary(Of ModuleTokenType, ModuleLicense) =
            New Dictionary(Of ModuleTokenType, ModuleLicense)
    ''' <summary>
    ''' GetSchoolTokenInformation reuses and returns this same list, so a caller still holding an
    ''' earlier result sees it cleared and refilled by the next call.
    ''' </summary>
    Private _schoolTokenList As ArrayList = Nothing
    ''' <summary>
    ''' Appended to the member name in every NotImplementedException message thrown here.
    ''' </summary>
    Private ReadOnly DoesNotApply As String = ": does Not Apply to Licensing Client API"

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Checks the arguments, reads the machine id, creates the logger and calls Connect. Connect's
    ''' result is not checked, so a failed connect leaves IsConnected false and Logon or ReLogin
    ''' throw later.
    ''' </summary>
    Public Sub New(lsDal As Dal, ikn As Integer, port As Integer, isLogEnabled As Boolean)
        ' OrElse stops at the first failing test, so a Nothing lsDal never reaches the property
        ' reads.
        If lsDal Is Nothing OrElse Not lsDal.IsContentSignatureInitialized OrElse lsDal.Cognito Is Nothing Then _
            Throw New ArgumentException("lsDal")
        ' Example: 1234567 (seven digits) and 100000000 (nine) throw, 12345678 passes. Or
        ' evaluates both sides, which changes nothing for these integer comparisons.
        If (ikn < 10000000) Or (ikn > 99999999) Then Throw New ArgumentException("ikn")
        _lsDal = lsDal
        _ikn = ikn
        _dalPort = port
        ' _MachineId is the backing field of the read-only auto-property MachineId, which can only
        ' be assigned here. It is set before the log line below so that line includes it.
        _MachineId = (New MachineInfo).CheckMachineID
        _isLogEnabled = isLogEnabled
        _logger = New Logger(isLogEnabled)
        _logger.WriteToLog("[LicensingClientAPI Initialized] MachineID: " & _MachineId)

        ' Runs the first service call during construction; an exception from LogDatabaseIdChanges'
        ' config.Save would leave the constructor through here.
        Connect()
    End Sub

#End Region

#Region " ILicensingClient Implementation "

#Region " Public Properties and Methods "

    Public ReadOnly Property AuthenticatedUser As ZalnevelPrincipal Implements ILicensingClient.AuthenticatedUser
        Get
            ' Gives Nothing whenever IsLoggedOn is false, even if _currentUser still holds a
            ' principal.
            Return If(IsLoggedOn, _currentUser, Nothing)
        End Get
    End Property

    Public ReadOnly Property ClientAccessLicenseCount As Integer Implements ILicensingClient.ClientAccessLicenseCount
        Get
            Return _zalnevelLicense.ClientAccessLicenses
        End Get
    End Property

    Public ReadOnly Property ConnectionString As String Implements ILicensingClient.ConnectionString
        Get
            Return _connectionString
        End Get
    End Property

    Public ReadOnly Property ConnectionStringForReporting As String Implements ILicensingClient.ConnectionStringForReporting
        Get
            Return _connectionStringForReporting
        End Get
    End Property

    Public ReadOnly Property DatabaseAndServerVersionsAreCompatible As Boolean _
        Implements ILicensingClient.DatabaseAndServerVersionsAreCompatible
        Get
            ' A Nothing DatabaseVersion gives False. Only Major and Minor are compared, so 10.3.1
            ' and 10.3.7 match while 10.3 and 10.4 do not.
            If _zalnevelLicense.DatabaseVersion IsNot Nothing Then
                Return _zalnevelLicense.DatabaseVersion.Major = _zalnevelLicense.ServerVersion.Major AndAlso
                       _zalnevelLicense.DatabaseVersion.Minor = _zalnevelLicense.ServerVersion.Minor
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property DatabaseId As String Implements ILicensingClient.DatabaseId
        Get
            Return _zalnevelLicense.DatabaseId
        End Get
    End Property

    Public ReadOnly Property DatabaseServerVersionDescription As String _
        Implements ILicensingClient.DatabaseServerVersionDescription
        Get
            Return _zalnevelLicense.DatabaseServerVersionDescription
        End Get
    End Property

    Public ReadOnly Property ForceFormClose As Boolean Implements ILicensingClient.ForceFormClose
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ForcePasswordChange As Boolean Implements ILicensingClient.ForcePasswordChange
        Get
            If _currentUser IsNot Nothing Then
                ' The direct cast throws InvalidCastException if the identity is not a
                ' ZalnevelIdentity.
                Dim passwordLastChanged As DateTime = CType(_currentUser.Identity, ZalnevelIdentity).PasswordLastChanged
                ' TotalDays is fractional, so 90.5 days since the last change already forces a
                ' change; otherwise the Logon-time flag decides.
                If DateTime.Now.Subtract(passwordLastChanged).TotalDays > 90 Then Return True
            End If
            Return _forcePasswordChange
        End Get
    End Property

    Public ReadOnly Property ForceRegistrationDate As DateTime Implements ILicensingClient.ForceRegistrationDate
        Get
            ' DateTime takes a 24-hour clock, so hour 11 here is the morning of the last
            ' representable day, not 23:59:59.
            Return New DateTime(9999, 12, 31, 11, 59, 59)
        End Get
    End Property

    Public ReadOnly Property HasDatabaseFailoverPartner As Boolean Implements ILicensingClient.HasDatabaseFailoverPartner
        Get
            ' With no logon, or after Disconnect, there is no string to parse, so the answer is
            ' False.
            If String.IsNullOrEmpty(_connectionString) Then Return False
            ' SqlConnectionStringBuilder parses the string and FailoverPartner is empty unless the
            ' Failover Partner keyword is present.
            Return Not String.IsNullOrEmpty(New SqlConnectionStringBuilder(_connectionString).FailoverPartner)
        End Get
    End Property

    Public ReadOnly Property InstallationId As String Implements ILicensingClient.InstallationId
        Get
            Return _zalnevelLicense.InstallationId
        End Get
    End Property

    Public ReadOnly Property IsApi As Boolean Implements ILicensingClient.IsApi
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean Implements ILicensingClient.IsConnected
        Get
            ' Only ProcessConnectResponse sets _isInitialized to True; Disconnect does not reset
            ' it, so after Disconnect a further Connect returns True at once without contacting
            ' the service.
            Return _isInitialized
        End Get
    End Property

    Public ReadOnly Property IsDatabaseOurInstall As Boolean Implements ILicensingClient.IsDatabaseOurInstall
        Get
            Return _zalnevelLicense.DatabaseServerIsOurInstall
        End Get
    End Property

    Public ReadOnly Property IsDisconnecting As Boolean Implements ILicensingClient.IsDisconnecting
        Get
            Return _disconnecting
        End Get
    End Property

    Public ReadOnly Property IsLoggedOn As Boolean Implements ILicensingClient.IsLoggedOn
        Get
            ' A device logon counts as logged on as long as the service returned a non-empty
            ' UserName for it.
            If _loggedOnAsDevice Then Return Not String.IsNullOrEmpty(_currentUsername)
            Return _currentUser IsNot Nothing AndAlso _currentUser.Identity.IsAuthenticated
        End Get
    End Property

    Public ReadOnly Property IsRegistered As Boolean Implements ILicensingClient.IsRegistered
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsRegisteredPrimary As Boolean Implements ILicensingClient.IsRegisteredPrimary
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsRegisteredSecondary As Boolean Implements ILicensingClient.IsRegisteredSecondary
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property LicensedForActivityManager As Boolean Implements ILicensingClient.LicensedForActivityManager
        Get
            ' Without a positive school the organization-wide flag decides. With one, the school
            ' token must grant the module and the school's LicenseType must not be None; the same
            ' pattern repeats for every LicensedFor property below.
            If SchoolID < 1 Then Return OrganizationLicensedForActivityManager
            Return LicenseType <> ProgramType.None AndAlso _schoolToken.LicensedForActivityManager
        End Get
    End Property

    Public ReadOnly Property LicensedForAgencyAccounting As Boolean Implements ILicensingClient.LicensedForAgencyAccounting
        Get
            If SchoolID < 1 Then Return OrganizationLicensedForAgencyAccounting
            Return LicenseType <> ProgramType.None AndAlso _schoolToken.LicensedForAgencyAccounting
        End Get
    End Property

    Public ReadOnly Property LicensedForAttendanceTracker As Boolean Implements ILicensingClient.LicensedForAttendanceTracker
        Get
            If SchoolID < 1 Then Return OrganizationLicensedForAttendanceTracker
            Return LicenseType <> ProgramType.None AndAlso _schoolToken.LicensedForAttendanceTracker
        End Get
    End Property

    Public ReadOnly Property LicensedForEmployeeData As Boolean Implements ILicensingClient.LicensedForEmployeeData
        Get
            If SchoolID < 1 Then Return OrganizationLicensedForEmployeeData
            Return LicenseType <> ProgramType.None AndAlso _schoolToken.LicensedForEmployeeData
        End Get
    End Property

    Public ReadOnly Property LicensedForExpensesAndLedger As Boolean Implements ILicensingClient.LicensedForExpensesAndLedger
        Get
            If SchoolID < 1 Then Return OrganizationLicensedForExpensesAndLedger
            Return LicenseType <> ProgramType.None AndAlso _schoolToken.LicensedForExpensesAndLedger
        End Get
    End Property

    Public ReadOnly Property LicensedForFamilyAccounting As Boolean Implements ILicensingClient.LicensedForFamilyAccounting
        Get
            If SchoolID < 1 Then Return OrganizationLicensedForFamilyAccounting
            Return LicenseType <> ProgramType.None AndAlso _schoolToken.LicensedForFamilyAccounting
        End Get
    End Property

    Public ReadOnly Property LicensedForFamilyData As Boolean Implements ILicensingClient.LicensedForFamilyData
        Get
            If SchoolID < 1 Then Return OrganizationLicensedForFamilyData
            Return LicenseType <> ProgramType.None AndAlso _schoolToken.LicensedForFamilyData
        End Get
    End Property

    Public ReadOnly Property LicensedForMealTracker As Boolean Implements ILicensingClient.LicensedForMealTracker
        Get
            If SchoolID < 1 Then Return OrganizationLicensedForMealTracker
            Return LicenseType <> ProgramType.None AndAlso _schoolToken.LicensedForMealTracker
        End Get
    End Property

    Public ReadOnly Property LicensedForPayroll As Boolean Implements ILicensingClient.LicensedForPayroll
        Get
            If SchoolID < 1 Then Return OrganizationLicensedForPayroll
            Return LicenseType <> ProgramType.None AndAlso _schoolToken.LicensedForPayroll
        End Get
    End Property

    Public ReadOnly Property LicenseType As ProgramType Implements ILicensingClient.LicenseType
        Get
            ' Reads the school token with no SchoolID check, so it depends on ChangeSchool or an
            ' update method having set _schoolToken.
            Return _schoolToken.LicenseType
        End Get
    End Property

    Public ReadOnly Property LicensingProblems As Boolean Implements ILicensingClient.LicensingProblems
        Get
            Return _zalnevelLicense.LicensingProblems
        End Get
    End Property

    Public ReadOnly Property LocalEndPointAddress As Byte() Implements ILicensingClient.LocalEndPointAddress
        Get
            Throw New NotImplementedException("LocalEndPointAddress" & DoesNotApply)
        End Get
    End Property

    Public ReadOnly Property NextRegistrationDate As DateTime Implements ILicensingClient.NextRegistrationDate
        Get
            Return New DateTime(9999, 12, 31, 11, 59, 59)
        End Get
    End Property

    ''' <summary>
    ''' Assigned once in the constructor from MachineInfo.CheckMachineID. It is sent as MachineId in
    ''' logon, logout, school-change and status requests, and as UserName for device logon.
    ''' </summary>
    Public ReadOnly Property MachineId As String Implements ILicensingClient.MachineId

    Public ReadOnly Property OrganizationLicensedForActivityManager As Boolean _
        Implements ILicensingClient.OrganizationLicensedForActivityManager
        Get
            ' Each OrganizationLicensedFor property passes through one flag of _zalnevelLicense,
            ' so its value changes whenever that license object is replaced.
            Return _zalnevelLicense.OrganizationLicensedForAM
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForAgencyAccounting As Boolean _
        Implements ILicensingClient.OrganizationLicensedForAgencyAccounting
        Get
            Return _zalnevelLicense.OrganizationLicensedForAG
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForAttendanceTracker As Boolean _
        Implements ILicensingClient.OrganizationLicensedForAttendanceTracker
        Get
            Return _zalnevelLicense.OrganizationLicensedForAT
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForEmployeeData As Boolean _
        Implements ILicensingClient.OrganizationLicensedForEmployeeData
        Get
            Return _zalnevelLicense.OrganizationLicensedForED
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForExpensesAndLedger As Boolean _
        Implements ILicensingClient.OrganizationLicensedForExpensesAndLedger
        Get
            Return _zalnevelLicense.OrganizationLicensedForEL
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForFamilyAccounting As Boolean _
        Implements ILicensingClient.OrganizationLicensedForFamilyAccounting
        Get
            Return _zalnevelLicense.OrganizationLicensedForFA
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForFamilyData As Boolean _
        Implements ILicensingClient.OrganizationLicensedForFamilyData
        Get
            Return _zalnevelLicense.OrganizationLicensedForFD
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForMealTracker As Boolean _
        Implements ILicensingClient.OrganizationLicensedForMealTracker
        Get
            Return _zalnevelLicense.OrganizationLicensedForMT
        End Get
    End Property

    Public ReadOnly Property OrganizationLicensedForPayroll As Boolean _
        Implements ILicensingClient.OrganizationLicensedForPayroll
        Get
            Return _zalnevelLicense.OrganizationLicensedForPR
        End Get
    End Property

    Public Property RaiseFileTransferProgressEvents As Boolean Implements ILicensingClient.RaiseFileTransferProgressEvents
        Get
            Throw New NotImplementedException("RaiseFileTransferProgressEvents" & DoesNotApply)
        End Get
        Set(value As Boolean)
            Throw New NotImplementedException("RaiseFileTransferProgressEvents" & DoesNotApply)
        End Set
    End Property

    Public ReadOnly Property RegistrationForced As Boolean Implements ILicensingClient.RegistrationForced
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property RegistrationWarning As Boolean Implements ILicensingClient.RegistrationWarning
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property RemoteEndPoint As EndPoint Implements ILicensingClient.RemoteEndPoint
        Get
            Throw New NotImplementedException("RemoteEndPoint" & DoesNotApply)
        End Get
    End Property

    Public ReadOnly Property SchoolID As Integer Implements ILicensingClient.SchoolID
        Get
            Return _schoolId
        End Get
    End Property

    Public ReadOnly Property ServerAddress As String Implements ILicensingClient.ServerAddress
        Get
            ' TrimEnd removes every trailing slash, so a base URL ending in "v1//" comes back
            ' ending in "v1".
            Return _lsDal.ServiceBaseUrl.TrimEnd("/"c)
        End Get
    End Property

    Public ReadOnly Property ServerBanner As String Implements ILicensingClient.ServerBanner
        Get
            Return _serverBanner
        End Get
    End Property

    Public ReadOnly Property ServerEndPoint As String Implements ILicensingClient.ServerEndPoint
        Get
            ' Returns the same text as ServerAddress; both come from the Dal's ServiceBaseUrl.
            Return _lsDal.ServiceBaseUrl.TrimEnd("/"c)
        End Get
    End Property

    Public ReadOnly Property ServerPort As Integer Implements ILicensingClient.ServerPort
        Get
            Return _dalPort
        End Get
    End Property

    Public ReadOnly Property ServerVersion As Version Implements ILicensingClient.ServerVersion
        Get
            Return _zalnevelLicense.ServerVersion
        End Get
    End Property

    Public ReadOnly Property TokenLicense As String Implements ILicensingClient.TokenLicense
        Get
            Return _zalnevelLicense.TokenLicense
        End Get
    End Property

    Public ReadOnly Property UpdateFileUriLookup As Dictionary(Of String, String) _
        Implements ILicensingClient.UpdateFileUriLookup
        Get
            ' Nothing until GetListOfClientFilesThatNeedUpdating has run with a non-empty server
            ' file list.
            Return _updateFileUriLookup
        End Get
    End Property


    ''' <summary>
    ''' A positive id is sent to v1/schoolChanged along with whether the current logon is a device.
    ''' The id and token are stored only if the service accepts it.
    ''' </summary>
    Public Sub ChangeSchool(schoolIdToChangeTo As Integer) Implements ILicensingClient.ChangeSchool
        ' Callers should verify school identification number is valid prior to calling this method.

        If schoolIdToChangeTo > 0 Then
            Dim request = New zalnevel.select.aws.licensing.dto.Request.SchoolChangedRequest() With {
                .IKN = _ikn,
                .SchoolId = schoolIdToChangeTo,
                .MachineId = MachineId,
                .TimeStamp = _lsDal.GetTimeStamp(),
                .IsDevice = _loggedOnAsDevice
                }
            ' A Nothing result here means a transport failure or non-200 status that
            ' ServiceRequest has already reported through ErrorEncountered.
            Dim serviceResponse =
                Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.SchoolChangedResponse)(NameOf(ChangeSchool),
                                                                                               "v1/schoolChanged",
                                                                                               request)
            ' On any failure both the id and the token are reset, so the LicensedFor properties
            ' fall back to organization-level flags instead of a stale school.
            If serviceResponse Is Nothing OrElse serviceResponse.Response.Status.HasError Then
                _schoolId = -1
                _schoolToken = Nothing
            Else
                ' The id is stored before the token conversion; if the conversion throws, the new
                ' id stays with the previous token.
                _schoolId = schoolIdToChangeTo

                Dim objectConverter = New ObjectConverter
                _schoolToken = objectConverter.DtoSchoolChangedResponseToLicensingSchoolChangedResponse(
                                                        serviceResponse.Response)
            End If
        Else
            ' Some callers set schoolIdToChangeTo = -1 after they call Disconnect
            _schoolId = -1
        End If
    End Sub

    ''' <summary>
    ''' Errors from Logout are swallowed, and the Finally block clears the user and both connection
    ''' strings whatever happens. _isInitialized is left as it is.
    ''' </summary>
    Public Sub Disconnect() Implements ILicensingClient.Disconnect
        Try
            _disconnecting = True
            ' Logout runs only while IsLoggedOn holds, so the service hears of a logoff only for
            ' an active user or device logon.
            If IsLoggedOn Then Logout()
        Catch
        Finally
            _currentUser = Nothing
            _connectionString = String.Empty
            _connectionStringForReporting = String.Empty
            ' The flag is reset in Finally, so IsDisconnecting cannot stay true after an
            ' exception.
            _disconnecting = False
        End Try
    End Sub

    Public Sub DownloadServerBasedClientInstallFile(filename As String) Implements _
            ILicensingClient.DownloadServerBasedClientInstallFile
        Throw New NotImplementedException("DownloadServerBasedClientInstallFile" & DoesNotApply)
    End Sub

    Public Sub KickUser(endPoint As String, message As String) Implements ILicensingClient.KickUser
        Throw New NotImplementedException("KickUser" & DoesNotApply)
    End Sub


    ''' <summary>
    ''' Sends the credentials to v1/login. A service-side error becomes an
    ''' UnauthorizedAccessException with a user-facing message; success builds the principal and
    ''' connection strings through ProcessLoginResponse.
    ''' </summary>
    Public Sub Logon(username As String, password As String) Implements ILicensingClient.Logon
        If String.IsNullOrEmpty(username) Then Throw New ArgumentNullException(NameOf(username))
        If String.IsNullOrEmpty(password) Then Throw New ArgumentNullException(NameOf(password))
        ' Verify that the instance has been initialized.
        If Not Me.IsConnected Then
            ' Connect must have succeeded, by the constructor or a later Connect call, before any
            ' user logon.
            Throw New ApplicationException(Licensing.ApiErr & "not configured and connected")
        End If

        ' A user logon ends any device logon of this client.
        _loggedOnAsDevice = False

        ' LoggedOnUserName carries the Windows account, prefixed with its domain when there is
        ' one.
        Dim request = New zalnevel.select.aws.licensing.dto.Request.LoginRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .UserName = username,
            .Password = password,
            .MachineName = Environment.MachineName,
            .MachineId = MachineId,
            .LoggedOnUserName = GetLoggedOnUsername()
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.LoginResponse)(NameOf(Logon),
                                                                                "v1/login",
                                                                                request)
        ' A transport failure returns quietly without throwing; the device flag above is already
        ' cleared, so callers must check IsLoggedOn to learn the result.
        If serviceResponse Is Nothing Then Return

        If serviceResponse.Response.Status.HasError Then
            _logger.WriteToLog("[Login] response: " & serviceResponse.Response.Status.Message)
            ' Lower-casing, trimming and dropping trailing periods lets "Invalid credentials."
            ' match the plain comparisons below.
            Dim message = serviceResponse.Response.Status.Message.ToLower.Trim
            message = message.TrimEnd("."c)

            Dim errMessage As String

            ' The branches are tried in order and the first match wins; both an unknown user and a
            ' wrong password map to the same message, so the caller cannot tell them apart.
            If message.Equals("user not found") OrElse message.Equals("invalid credentials") Then
                errMessage = "Login failed: username and/or password is incorrect."
            ElseIf message.EndsWith("too many invalid login attempts") Then
                errMessage = serviceResponse.Response.Status.Message
            ElseIf message.StartsWith("user record is locked") Then
                ' The service text is kept and an unlock hint is added after a line break.
                errMessage = serviceResponse.Response.Status.Message _
                             & "," & (Environment.NewLine) _
                             & "or you may contact a System Supervisor to have your user account unlocked."
            ElseIf message.EndsWith("not enough available seats") Then
                errMessage = "Login rejected: not enough available seats."
            ElseIf message.EndsWith("username is not active") Then
                errMessage = "Login failed: user account associated with username is not active."
            ElseIf message.Contains("is already logged in") Then
                errMessage = serviceResponse.Response.Status.Message
            ElseIf message.EndsWith("due to licensing problems") Then
                errMessage = serviceResponse.Response.Status.Message
            ElseIf message.StartsWith("unable to") Then
                ' Any message starting with "unable to" keeps the service text and adds a
                ' server-error suffix.
                errMessage = serviceResponse.Response.Status.Message & ", an error occured on the server."
            Else
                ' Every message not matched above ends up here.
                errMessage = "Login failed: The user must login from the main login screen."
            End If

            Throw New UnauthorizedAccessException(errMessage)
        Else
            ' ProcessLoginResponse can clear _currentUser on a conversion error, so the user name
            ' and force flag are set only when an authenticated principal remains.
            ProcessLoginResponse(serviceResponse.Response)
            If _currentUser IsNot Nothing AndAlso
               _currentUser.Identity.IsAuthenticated Then
                _currentUsername = username
                ' Compares under the current culture, ignoring case: user "Admin" with password
                ' "admin" sets the flag, and ForcePasswordChange then reports True.
                _forcePasswordChange = String.Equals(username, password, StringComparison.CurrentCultureIgnoreCase)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the identity and principal from the login response, then rewrites the ApplicationName
    ''' of both returned connection strings. Any exception clears _currentUser and raises
    ''' ErrorEncountered instead of propagating.
    ''' </summary>
    Private Sub ProcessLoginResponse(response As zalnevel.select.aws.licensing.dto.Response.LoginResponse)
        Try
            Dim objectConverter As New ObjectConverter()
            Dim cachedCredential = _
                objectConverter.DtoLoginResponseToZalnevelIdentityUserInfo(response)
            Dim userIdentity = _
                New ZalnevelIdentity(cachedCredential, New IntPtr(cachedCredential.ZalneVelUserId),
                                    response.UserAdminGroupTId)
            Dim zalnevelPrincipal = _
                New ZalnevelPrincipal(userIdentity)
            ' The principal is stored before the connection strings are parsed, so a bad string
            ' still leaves no logged-on user because the Catch block clears it.
            _currentUser = zalnevelPrincipal

            Dim sqlConnectionStringBuilder As SqlConnectionStringBuilder

            ' v10 Related
            sqlConnectionStringBuilder = New SqlConnectionStringBuilder(response.ConnectionString)
            ' ApplicationName is the Application Name keyword SQL Server records for each
            ' connection, so client and reporting connections can be told apart on the server.
            sqlConnectionStringBuilder.ApplicationName = "Zalnevel v10 Client"
            _connectionString = sqlConnectionStringBuilder.ConnectionString

            ' Reporting Related
            sqlConnectionStringBuilder = New SqlConnectionStringBuilder(response.ConnectionStringForReporting)
            sqlConnectionStringBuilder.ApplicationName = "Zalnevel v10 Reporting"
            ' If this second parse throws, _connectionString already holds the new value while
            ' _connectionStringForReporting keeps its old one.
            _connectionStringForReporting = sqlConnectionStringBuilder.ConnectionString
        Catch ex As Exception
            _currentUser = Nothing
            RaiseEvent ErrorEncountered(New Exception(NameOf(ProcessLoginResponse), ex))
        End Try
    End Sub

    ''' <summary>
    ''' Logs this machine on as a device through v1/loginAsDevice. Unlike Logon it does nothing when
    ''' not connected instead of throwing, and it clears the device state before the call, so any
    ''' failure leaves no device logon.
    ''' </summary>
    Public Sub LogonAsDevice(deviceId As String, description As String) Implements ILicensingClient.LogonAsDevice
        If String.IsNullOrEmpty(deviceId) Then Throw New ArgumentNullException(NameOf(deviceId))
        If String.IsNullOrEmpty(description) Then Throw New ArgumentNullException(NameOf(description))

        If IsConnected Then
            _loggedOnAsDevice = False
            _currentUsername = String.Empty
            _forcePasswordChange = False

            ' The service sees the machine id as user name and the Windows machine name as
            ' password, while the caller's description goes in MachineName.
            Dim request = New zalnevel.select.aws.licensing.dto.Request.LoginRequest() With {
                .IKN = _ikn,
                .UserName = MachineId,                              ' The machine id is used as the device user name
                .Password = Environment.MachineName,
                .MachineId = MachineId,
                .MachineName = description,
                .TimeStamp = _lsDal.GetTimeStamp(),
                .LoggedOnUserName = GetLoggedOnUsername()
            }

            Dim serviceResponse =
                Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.LoginResponse)(NameOf(LogonAsDevice),
                                                                                    "v1/loginAsDevice",
                                                                                    request)
            ' A transport failure leaves the cleared state and returns without an exception.
            If serviceResponse Is Nothing Then Return

            If serviceResponse.Response.Status.HasError Then
                ' Unlike Logon, the service message is passed on unchanged.
                Throw New UnauthorizedAccessException(serviceResponse.Response.Status.Message)
            Else

                ' This name is what makes IsLoggedOn true for the device, so an empty UserName
                ' from the service leaves the device not logged on.
                _currentUsername = serviceResponse.Response.UserName
                _connectionString = String.Empty
                ' Only the primary string is rebuilt below; a device logon leaves the reporting
                ' string empty.
                _connectionStringForReporting = String.Empty

                ' v10 Related 
                Dim sqlConnectionStringBuilder As New SqlConnectionStringBuilder(
                        serviceResponse.Response.ConnectionString)
                sqlConnectionStringBuilder.ApplicationName = "Zalnevel v10 Check-In"
                _connectionString = sqlConnectionStringBuilder.ConnectionString

                ' Set last, so a connection string that fails to parse leaves the flag false.
                _loggedOnAsDevice = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' A device logs out as user id -1. For a user whose logon is no longer valid, UserId keeps its
    ''' default value. Local state, _loggedOnAsDevice included, is cleared whatever the service returns.
    ''' </summary>
    Public Sub Logout() Implements ILicensingClient.Logout
        Dim request = New zalnevel.select.aws.licensing.dto.Request.LogoutRequest() With {
            .IKN = _ikn,
            .MachineId = MachineId,
            .TimeStamp = _lsDal.GetTimeStamp()
        }
        ' -1 stands for the device in place of a user id.
        If _loggedOnAsDevice Then
            ' -1 is designated as device userid.
            request.UserId = -1
        Else
            ' For a user whose logon is no longer valid, UserId is left unset, as the summary
            ' says.
            If IsLoggedOn AndAlso _currentUser IsNot Nothing Then
                request.UserId = CType(_currentUser.Identity, ZalnevelIdentity).ZalnevelUserId
            End If
        End If

        ' The result is ignored; failures are already reported by ServiceRequest, and local state
        ' below is cleared either way.
        Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.LogoutResponse)(NameOf(Logout),
                                                                             "v1/logout",
                                                                             request)

        _currentUsername = String.Empty
        _currentUser = Nothing
        _loggedOnAsDevice = False
    End Sub

    ''' <summary>
    ''' Shared by every service call. It times the post, posts through the Dal and returns the typed
    ''' response only for HTTP 200. A thrown exception or any other status becomes Nothing, an
    ''' ErrorEncountered event and a log line, so callers check for Nothing and, where it matters,
    ''' Response.Status.HasError.
    ''' </summary>
    Private Function ServiceRequest(Of T)(callingMethod As String, endPoint As String, bodyToPost As Object) _
        As ServiceResponse(Of T)
        ' One timer on the shared logger serves all calls; the elapsed time is written only on
        ' success.
        _logger.StartTimer()
        Dim serviceResponse As ServiceResponse(Of T)
        Try
            serviceResponse = _lsDal.PostSyncT(Of T)(endPoint, bodyToPost)
        Catch ex As Exception
            ' Callers never see the exception itself; they get Nothing, and the handler at the end
            ' of the class logs the event as well, so the failure is logged twice.
            RaiseEvent ErrorEncountered(New Exception(String.Format("{0} {1}", callingMethod, endPoint), ex))

            _logger.WriteToLog("[" & callingMethod & "] " & endPoint & " " & ex.ToString())

            Return Nothing
        End Try

        ' Any status other than 200, including other 2xx codes such as 204, counts as a failure.
        If Not serviceResponse.HTTPStatus = 200 Then
            RaiseEvent ErrorEncountered(
                 New Exception(String.Format("{0}{1} {2} returned HTTPStatus {3}", Licensing.ApiErr,
                                             callingMethod, endPoint, serviceResponse.HTTPStatus)))

            _logger.WriteToLog(
                "[" & callingMethod & "] " & endPoint & " " & _lsDal.RawErrorContent)

            Return Nothing
        Else

            _logger.WriteToLog(
                "[" & callingMethod & "] " & endPoint & " " &
                "Duration: " & _logger.ElapsedTime())

            ' A 200 can still carry Status.HasError, which is why several callers test it after
            ' the Nothing check.
            Return serviceResponse
        End If
    End Function

    Public Sub MessageUser(endPoint As String, message As String) Implements ILicensingClient.MessageUser
        Throw New NotImplementedException("MessageUser" & DoesNotApply)
    End Sub

    Public Sub NetworkAvailabilityChanged(sender As Object, e As Devices.NetworkAvailableEventArgs) Implements _
            ILicensingClient.NetworkAvailabilityChanged
        ' Only the loss of the network is reported; it raises Disconnected but changes no state,
        ' and the return of the network raises nothing.
        If Not e.IsNetworkAvailable Then RaiseEvent Disconnected("Your network connection is no longer available.")
    End Sub

    Public Sub NotifyServerUpdateUploadComplete() Implements ILicensingClient.NotifyServerUpdateUploadComplete
        Throw New NotImplementedException("NotifyServerUpdateUploadComplete" & DoesNotApply)
    End Sub

    Public Sub RegisterZalnevel(password As String) Implements ILicensingClient.RegisterZalnevel
        Throw New NotImplementedException("RegisterZalnevel" & DoesNotApply)
    End Sub

    Public Sub RestoreDatabase(backupFileToRestore As String) Implements ILicensingClient.RestoreDatabase
        Throw New NotImplementedException("RestoreDatabase" & DoesNotApply)
    End Sub

    Public Sub InitializeBackupManager() Implements ILicensingClient.InitializeBackupManager
        Throw New NotImplementedException("InitializeBackupManager" & DoesNotApply)
    End Sub

    ''' <summary>
    ''' Sends new install and token keys with the current school id, which may still be
    ''' Integer.MinValue or -1 when no school is selected.
    ''' </summary>
    Public Sub UpdateLicenseInformation(installKey As String, tokenKey As String) _
        Implements ILicensingClient.UpdateLicenseInformation
        If String.IsNullOrEmpty(installKey) Then Throw New ArgumentNullException(NameOf(installKey))
        If String.IsNullOrEmpty(tokenKey) Then Throw New ArgumentNullException(NameOf(tokenKey))

        Dim request = New zalnevel.select.aws.licensing.dto.Request.LicenseInformationRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .InstallationKeyNumber = installKey,
            .TokenKeyNumber = tokenKey,
            .SchoolId = _schoolId
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.LicenseInformationResponse) _
                (NameOf(UpdateLicenseInformation), "v1/updateLicenseInformation", request)
        ' Only a Nothing result is filtered; Status is not consulted before the license and school
        ' token are replaced.
        If serviceResponse IsNot Nothing Then
            ' NOTE: Don't process the UpdatedLicenses from the response. For multi-location scenarios, this
            '       could cause havoc if the DAL returned more than just the current school license.
            '		Just update the Zalnevel license and the current school token.
            Dim objectConverter As New ObjectConverter
            ' The whole program license is replaced, so every license-derived property reflects
            ' the new keys from here on.
            _zalnevelLicense =
                objectConverter.DtoProgramLicenseToLicensingProgramLicense(serviceResponse.Response.ZalnevelLicense)
            _schoolToken =
                objectConverter.DtoSchoolChangedResponseToLicensingSchoolChangedResponse(
                    serviceResponse.Response.SchoolToken)
        End If
    End Sub

    ''' <summary>
    ''' Sends the changed school licenses to v1/updateTokenUsage and, on a reply, replaces the
    ''' program license and current school token as UpdateLicenseInformation does.
    ''' </summary>
    Public Sub UpdateTokenUsage(modifiedTokens As ArrayList) Implements ILicensingClient.UpdateTokenUsage
        If modifiedTokens Is Nothing Then Throw New ArgumentNullException(NameOf(modifiedTokens))

        ' Only process and call service if list has one or more entries.
        If modifiedTokens.Count Then

            Dim objectConverter As New ObjectConverter
            Dim schoolLicense As SchoolLicense
            ' The capacity is set to the input count, since each entry converts to exactly one
            ' DTO.
            Dim dtoSchoolLicenseList = New List(Of zalnevel.select.aws.licensing.dto.SchoolLicense)(modifiedTokens.Count)
            For Each o As Object In modifiedTokens
                ' Every entry must be a SchoolLicense; DirectCast throws InvalidCastException for
                ' anything else before any request is sent.
                schoolLicense = DirectCast(o, SchoolLicense)
                dtoSchoolLicenseList.Add(objectConverter.LicensingSchoolLicenseToDtoSchoolLicense(schoolLicense))
            Next o

            Dim request = New zalnevel.select.aws.licensing.dto.Request.TokenUsageRequest() With {
                .IKN = _ikn,
                .TimeStamp = _lsDal.GetTimeStamp(),
                .SchoolLicenseList = dtoSchoolLicenseList,
                .SchoolId = _schoolId
            }

            Dim serviceResponse =
                Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.LicenseInformationResponse) _
                    (NameOf(UpdateTokenUsage), "v1/updateTokenUsage", request)
            ' As with the license update, the updated licenses in the response are not applied to
            ' any school but the current one.
            If serviceResponse IsNot Nothing Then
                ' Don't process the UpdatedLicenses due to multi-location considerations.
                _zalnevelLicense =
                    objectConverter.DtoProgramLicenseToLicensingProgramLicense(serviceResponse.Response.ZalnevelLicense)
                _schoolToken =
                    objectConverter.DtoSchoolChangedResponseToLicensingSchoolChangedResponse(
                        serviceResponse.Response.SchoolToken)
            End If
        End If
    End Sub

    Public Sub UploadClientUpdate(filename As String) Implements ILicensingClient.UploadClientUpdate
        Throw New NotImplementedException("UploadClientUpdate" & DoesNotApply)
    End Sub

    Public Sub UploadDatabaseBackupFile(filename As String) Implements ILicensingClient.UploadDatabaseBackupFile
        Throw New NotImplementedException("UploadDatabaseBackupFile" & DoesNotApply)
    End Sub

#End Region

#Region " Properties and methods that applies to ClientAPI but not to ClientLicensing, These should be in ILicensingClient eventually "

    Public Function BackupDatabase() As ArrayList Implements ILicensingClient.BackupDatabase
        ' Every member that throws with DoesNotApply has no counterpart on this client, so the
        ' interface is satisfied without behaviour.
        Throw New NotImplementedException("BackupDatabase" & DoesNotApply)
    End Function

    ''' <summary>
    ''' Checks the logon and arguments, rejects a new password matching any stored history entry
    ''' locally, then sends old and new credentials with their hashes to v1/changePassword. Returns
    ''' False on a history match, a transport failure or a refusal from the service.
    ''' </summary>
    Public Function ChangePassword(oldPassword As String,
                                   newPassword As String) As Boolean Implements ILicensingClient.ChangePassword
        If Not IsLoggedOn Then Throw New InvalidOperationException("Not Logged on")
        If _currentUser Is Nothing OrElse
           Not _currentUser.Identity.IsAuthenticated Then _
            Throw New InvalidOperationException("Not authenticated")
        If String.IsNullOrEmpty(oldPassword) Then Throw New ArgumentNullException(NameOf(oldPassword))
        If String.IsNullOrEmpty(newPassword) Then Throw New ArgumentNullException(NameOf(newPassword))
        ' The comparison is ordinal and case-sensitive, so "Secret" to "secret" is allowed past
        ' this point.
        If oldPassword = newPassword Then Throw New ArgumentException("Old and new passwords cannot be the same")

        ' Verify user's new password is not currently in the password history.
        ' Using v10 Server logic as model. (credentialFactory.IsCredentialInPasswordHistory method)
        Dim zalnevelUserId = CType(_currentUser.Identity, ZalnevelIdentity).ZalnevelUserId
        ' Negative ids throw here; 0 passes this check.
        If zalnevelUserId < 0 Then Throw New InvalidOperationException("zalnevelUserId must be > 0")

        ' Improved performance: Compare new to previous passwords prior to calling server.
        Dim zalnevelUserInfo As New ZalnevelUserInfo(zalnevelUserId, ConnectionString)
        Dim valueFound = False
        For Each saltAndHash As SaltAndHash In zalnevelUserInfo.PasswordHistory
            ' Create a new temp password credential value from an existing password using a userid value.
            Dim hashAndSalt As SaltAndHash
            ' Each history entry has its own salt, so the new password is hashed once per entry
            ' with that salt; equal base64 text means equal hash bytes.
            hashAndSalt = HashPasswordWithExistingSalt(saltAndHash.SaltBytes, newPassword)
            Dim candidateHash As String = Convert.ToBase64String(hashAndSalt.HashBytes)
            ' The stored hash of the earlier password.
            Dim storedHash As String = Convert.ToBase64String(saltAndHash.HashBytes)

            ' Ordinal comparison is needed because base64 is case-sensitive.
            If candidateHash.Equals(storedHash, StringComparison.Ordinal) Then
                valueFound = True
                Exit For
            End If
        Next
        If valueFound Then
            ' The history match is written to the event log under the current user and school, and
            ' no server call is made.
            InsertEventLog(EventLogSeverity.Failure, EventLogType.CredentialManagementEvent,
                           "Password change failed; password appears in recent use list")
            Return False
        End If

        ' Hashes are returned to server to be compared, not plain text values 
        Dim storedHashAndSalt = HashPasswordWithExistingSalt(zalnevelUserInfo.CurrentPasswordSalt, oldPassword)
        Dim newHashAndSalt = HashStringWithNewSalt(newPassword)
        ' Convert from Byte() to base64 Strings
        Dim oldPasswordHash = Convert.ToBase64String(storedHashAndSalt.HashBytes)
        Dim newPasswordSalt = Convert.ToBase64String(newHashAndSalt.SaltBytes)
        Dim newPasswordHash = Convert.ToBase64String(newHashAndSalt.HashBytes)

        Dim request = New zalnevel.select.aws.licensing.dto.Request.ChangePasswordRequest() With {
            .IKN = _ikn,
            .MachineName = Environment.MachineName,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .NewPassword = newPassword,
            .OldPassword = oldPassword,
            .ZalnevelUserId = zalnevelUserId,
            .OldPasswordHash = oldPasswordHash,
            .NewPasswordSalt = newPasswordSalt,
            .NewPasswordHash = newPasswordHash,
            .UserName = _currentUsername
                }
        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.ChangePasswordResponse)(
                NameOf(ChangePassword),
                "v1/changePassword",
                request)
        ' A transport failure returns False and leaves the force flag unchanged.
        If serviceResponse Is Nothing Then Return False

        Dim retval = serviceResponse.Response.PasswordRequestSuccess
        ' Turn off after first use paradigm if password change successful.
        If retval Then
            ' Only a successful change clears the force flag; the 90-day age test in
            ' ForcePasswordChange is read from the identity, which this method does not update.
            If _forcePasswordChange Then _forcePasswordChange = False
        End If
        Return retval
    End Function


    ''' <summary>
    ''' Calls v1/connect once per instance. On success the program license and banner are stored,
    ''' the database id change is recorded, and True is returned; later calls return True at once
    ''' while _isInitialized holds.
    ''' </summary>
    Public Function Connect() As Boolean Implements ILicensingClient.Connect
        If IsConnected Then Return True

        ' Cleared before the request so a failed attempt leaves IsConnected false.
        _isInitialized = False

        Dim request = New zalnevel.select.aws.licensing.dto.Request.ConnectRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp()
            }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.ConnectResponse)(NameOf(Connect),
                                                                                  "v1/connect",
                                                                                  request)

        ' HasError is tested as well as Nothing, since the service can answer 200 with an error
        ' status.
        If serviceResponse Is Nothing OrElse serviceResponse.Response.Status.HasError Then Return False

        ' Sets _isInitialized only if the license converts without an exception.
        ProcessConnectResponse(serviceResponse.Response)
        ' A connect without a banner counts as failed for the return value, and the database id is
        ' then not recorded.
        If String.IsNullOrEmpty(_serverBanner) Then Return False

        LogDatabaseIdChanges()

        Return True
    End Function

    ''' <summary>
    ''' Compares the connected DatabaseId with the LastDatabaseID app setting and saves the config
    ''' when it is missing or different. Example: stored "A", connected "B" logs
    ''' PreviousDatabaseID=[A] DatabaseID=[B], stores "B" and saves; a missing setting logs only the
    ''' new id; equal ids save nothing.
    ''' </summary>
    Private Sub LogDatabaseIdChanges()
        If String.IsNullOrEmpty(_serverBanner) Then Return

        Dim shouldSave As Boolean = False
        Dim previousDatabaseID = ""

        Dim config = Licensing.GetZalnevelConfig()
        Dim appSettingElem = config.AppSettings.Settings("LastDatabaseID")
        If appSettingElem Is Nothing Then
            config.AppSettings.Settings.Add("LastDatabaseID", DatabaseId)
            shouldSave = True
        ElseIf appSettingElem.Value <> DatabaseId Then
            previousDatabaseID = appSettingElem.Value
            shouldSave = True
            appSettingElem.Value = DatabaseId
        End If

        If shouldSave Then
            ' Logging failures are swallowed so config.Save still runs; an exception from Save
            ' itself is not caught here and reaches Connect's caller.
            Try
                ' An empty previous id covers both a newly added setting and a stored empty value.
                If previousDatabaseID = "" Then
                    _logger.WriteToLog("Licensing server changed: ServerAddress=[" & ServerAddress & "] DatabaseID=[" &
                                       DatabaseId & "]")
                Else
                    _logger.WriteToLog("Licensing server changed: ServerAddress=[" & ServerAddress &
                                       "] PreviousDatabaseID=[" & previousDatabaseID & "] DatabaseID=[" & DatabaseId &
                                       "]")
                End If
            Catch
            End Try
            config.Save()
        End If
    End Sub


    ''' <summary>
    ''' True only when the service reports success; a transport failure or error status gives False.
    ''' </summary>
    Public Function DeleteResetCode(
        userName As String) As Boolean Implements ILicensingClient.DeleteResetCode
        If String.IsNullOrEmpty(userName) Then Throw New ArgumentNullException(NameOf(userName))

        Dim request = New zalnevel.select.aws.licensing.dto.Request.DeleteResetCodeRequest() With {
            .IKN = _ikn,
            .UserName = userName,
            .TimeStamp = _lsDal.GetTimeStamp()
            }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.BooleanResponse)(NameOf(DeleteResetCode),
                                                                                  "v1/deleteResetCode",
                                                                                  request)
        If serviceResponse Is Nothing OrElse serviceResponse.Response.Status.HasError Then Return False

        Return serviceResponse.Response.IsSuccess
    End Function

    Public Function DownloadDatabaseBackupFile(filename As String, targetFilePath As String) As String _
        Implements ILicensingClient.DownloadDatabaseBackupFile
        Throw New NotImplementedException("DownloadDatabaseBackupFile" & DoesNotApply)
    End Function

    Public Function GetBackupFileList() As ArrayList Implements ILicensingClient.GetBackupFileList
        Throw New NotImplementedException("GetBackupFileList" & DoesNotApply)
    End Function

    ''' <summary>
    ''' userName is sent as given, with no null check; any failure yields an empty list instead of
    ''' Nothing.
    ''' </summary>
    Public Function GetDestinations(userName As String) As List(Of PasswordResetInfo) _
           Implements ILicensingClient.GetDestinations
        Dim request = New zalnevel.select.aws.licensing.dto.Request.ResetDestinationsRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .UserName = userName
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.ResetDestinationsResponse)(NameOf(GetDestinations),
                                                                                            "v1/resetDestinations",
                                                                                            request)
        If serviceResponse Is Nothing OrElse serviceResponse.Response.Status.HasError Then _
            Return New List(Of PasswordResetInfo)

        Dim objectConverter As New ObjectConverter
        Return objectConverter.DtoResetDestinationsResponseToListOfLicensingPasswordResetInfo(serviceResponse.Response)
    End Function


    ''' <summary>
    ''' Asks the service for its ikn value and returns Nothing only on transport failure; an error
    ''' status is not tested.
    ''' </summary>
    Public Function GetIKN() As String Implements ILicensingClient.GetIKN
        Dim request = New zalnevel.select.aws.licensing.dto.Request.IknRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp()
            }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.IknResponse)(NameOf(GetIKN),
                                                                              "v1/installationKeyNumber",
                                                                              request)

        If serviceResponse Is Nothing Then Return Nothing

        Return serviceResponse.Response.LicensingExtendedProperties.IKN
    End Function


    Public Function GetLastLoggedInSchoolName(zalnevelUserId As Integer) As String _
           Implements ILicensingClient.GetLastLoggedInSchoolName
        ' Ids of 0 and below throw; a failed call returns an empty string, not Nothing.
        If zalnevelUserId <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(zalnevelUserId))

        Dim request = New zalnevel.select.aws.licensing.dto.Request.LastLoggedInSchoolNameRequest() With {
            .IKN = _ikn,
            .ZalnevelUserId = zalnevelUserId,
            .TimeStamp = _lsDal.GetTimeStamp()
                }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.LastLoggedInSchoolNameResponse)(
                NameOf(GetLastLoggedInSchoolName),
                "v1/lastLoggedInSchoolName",
                request)

        If serviceResponse Is Nothing OrElse serviceResponse.Response.Status.HasError Then Return ""
        Return serviceResponse.Response.LastLoggedInSchoolName
    End Function

    Public Function GetListOfClientFiles() As List(Of FileList) Implements ILicensingClient.GetListOfClientFiles
        Throw New NotImplementedException("GetListOfClientFiles" & DoesNotApply)
    End Function

    ''' <summary>
    ''' Hashes the local client files on a thread-pool thread while the server file list is fetched,
    ''' waits for the hashing, rebuilds the file-name-to-URI map and hands both lists to
    ''' FileManagement. Returns an empty list when the service fails or lists no files.
    ''' </summary>
    Public Function GetListOfClientFilesThatNeedUpdating(
        Optional writeToLog As Boolean = False) As List(Of FileList) _
        Implements ILicensingClient.GetListOfClientFilesThatNeedUpdating
        ' Use a separate thread to generate a list of client-side checksums.
        _clientFileChecksums = New Dictionary(Of String, UInt32)
        _clientFilesChecksumEvent = New ManualResetEvent(False)
        ' Hashing runs in parallel with the service call below, so the wait afterwards costs only
        ' the time hashing outlasts the request.
        ThreadPool.QueueUserWorkItem(AddressOf ClientFileChecksumsThreadProc)

        Dim request = New zalnevel.select.aws.licensing.dto.Request.FileListRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp()
                }

        Dim serviceResponse As ServiceResponse(Of zalnevel.select.aws.licensing.dto.Response.FileListResponse) _
            = Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.FileListResponse)(
                  NameOf(GetListOfClientFilesThatNeedUpdating),
                  "v1/fileList",
                  request)

        ' A failed request returns without waiting, leaving the worker to finish on its own.
        If serviceResponse Is Nothing Then Return New List(Of FileList)

        Dim serverFileProperties = serviceResponse.Response.Files
        ' Wait for Client file checksum event to be signaled.
        _clientFilesChecksumEvent.WaitOne()

        ' The lists are logged before the comparison so the raw server and local data appear even
        ' when nothing needs updating.
        If writeToLog Then WriteFileListsToLog(serverFileProperties, _clientFileChecksums)

        If serverFileProperties.Count = 0 Then Return New List(Of FileList)

        ' Populate the client-side file list object and update file Uri lookup.
        _updateFileUriLookup = New Dictionary(Of String, String)(serverFileProperties.Count)
        Dim clientFileList = New ArrayList(serverFileProperties.Count)
        For Each fileProperties As zalnevel.select.aws.licensing.dto.FileProperties In serverFileProperties
            ' Dictionary.Add throws ArgumentException if the server lists the same file name
            ' twice, and that exception leaves this method.
            _updateFileUriLookup.Add(String.Format("{0}", fileProperties.FileName), fileProperties.URI)
            clientFileList.Add(New FileList() With {
                .Filename = fileProperties.FileName,
                .Checksum = fileProperties.Checksum
        })
        Next

        ' Compare client file checksum information with that of the server.
        Dim clientFileManager = New FileManagement()
        ' Which files differ is decided by FileManagement from the server list, the local
        ' checksums and the installation id.
        Dim filesThatNeedUpdating As List(Of FileList) = _
                clientFileManager.GetListOfClientFilesThatNeedUpdating(
                                clientFileList, _clientFileChecksums, _zalnevelLicense.InstallationId)

        If writeToLog Then WriteFilesThatNeedUpdatingToLog(filesThatNeedUpdating)


        Return filesThatNeedUpdating
    End Function

    ''' <summary>
    ''' Writes one line per server file as checksum, name and quoted URI, then one line per local
    ''' file as checksum and name, each block between start and end markers. Example: a local
    ''' App.exe with checksum 305419896 is written as "    305419896 App.exe".
    ''' </summary>
    Private Sub WriteFileListsToLog(serverFileProperties As List(Of zalnevel.select.aws.licensing.dto.FileProperties), clientFileChecksums As Dictionary(Of String, UInt32))
        If Not _isLogEnabled Then Return

        ' 20000 is only the starting capacity; StringBuilder grows past it for long lists.
        Dim sb As New StringBuilder(20000)
        sb.AppendLine("[ServerFileList Start]")
        For Each fileProperties As zalnevel.select.aws.licensing.dto.FileProperties In serverFileProperties
            sb.AppendLine(String.Format("    {0} {1} ""{2}""", fileProperties.Checksum, fileProperties.FileName,
                                        fileProperties.URI))
        Next
        _logger.WriteToLog(sb.ToString)
        _logger.WriteToLog("[ServerFileList End]")

        Dim sb2 As New StringBuilder(20000)
        sb2.AppendLine("[ClientFileList Start]")
        ' Called only after WaitOne, so the worker has finished writing the dictionary being
        ' enumerated.
        For Each filename In clientFileChecksums.Keys
            sb2.AppendLine(String.Format("    {0} {1}", clientFileChecksums(filename), filename))
        Next
        _logger.WriteToLog(sb2.ToString)
        _logger.WriteToLog("[ClientFileList End]")
    End Sub

    ''' <summary>
    ''' Logs the comparison result as checksum and file name lines between markers, only when
    ''' logging is enabled.
    ''' </summary>
    Private Sub WriteFilesThatNeedUpdatingToLog(filesThatNeedUpdating As List(Of FileList))
        If Not _isLogEnabled Then Return

        Dim sb As New StringBuilder(20000)
        sb.AppendLine("[FilesThatNeedUpdating Start]")
        For Each file In filesThatNeedUpdating
            sb.AppendLine(String.Format("    {0} {1}", file.Checksum, file.Filename))
        Next
        _logger.WriteToLog(sb.ToString)
        _logger.WriteToLog("[FilesThatNeedUpdating End]")
    End Sub

    Public Function GetLoggedOnUserList() As ArrayList Implements ILicensingClient.GetLoggedOnUserList
        Dim request = New zalnevel.select.aws.licensing.dto.Request.LoggedOnUserListRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp()
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.LoggedOnUserListResponse)(
                                NameOf(GetLoggedOnUserList),
                                "v1/loggedOnUsers",
                                request)
        ' Any failure yields an empty ArrayList instead of Nothing, so callers can enumerate the
        ' result directly.
        If serviceResponse Is Nothing OrElse serviceResponse.Response.Status.HasError Then Return New ArrayList

        Dim objectConverter As New ObjectConverter()
        Return objectConverter.DtoLoggedOnUsersListToLicensingLoggedOnUserList(serviceResponse.Response.LoggedOnUsers)
    End Function

    Public Function GetOptionsDefaultValueByDescription(
        description As String) As String Implements ILicensingClient.GetOptionsDefaultValueByDescription

        If String.IsNullOrEmpty(description) Then Throw New ArgumentNullException(NameOf(description))

        Dim request = New zalnevel.select.aws.licensing.dto.Request.OptionsDefaultValueRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .Description = description
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.OptionsDefaultValueResponse)(
                             NameOf(GetOptionsDefaultValueByDescription),
                             "v1/optionsDefaultSetting",
                             request)
        ' Nothing on transport failure; the value is passed through even when the status carries
        ' an error.
        If serviceResponse Is Nothing Then Return Nothing

        Return serviceResponse.Response.Value
    End Function

    Public Function GetZalnevelUserId(userName As String) As Integer Implements ILicensingClient.GetZalnevelUserId
        If String.IsNullOrEmpty(userName) Then Throw New ArgumentNullException(NameOf(userName))


        Dim request = New zalnevel.select.aws.licensing.dto.Request.ZalnevelUserIdRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .UserName = userName
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.ZalnevelUserIdResponse)(NameOf(GetZalnevelUserId),
                                                                                        "v1/zalnevelUserId",
                                                                                        request)

        ' 0 is returned on transport failure, so callers cannot tell that from a user id of 0 sent
        ' by the service.
        If serviceResponse Is Nothing Then Return 0

        Return serviceResponse.Response.ZalnevelUserId
    End Function

    ''' <summary>
    ''' Looks up the purchased count for a module in the table filled by GetSchoolTokenInformation:
    ''' FullTokens for ProgramType.Full, MiniTokens for every other program type except None. None,
    ''' an unknown module or any exception while reading gives 0.
    ''' </summary>
    Public Function GetPurchasedTokenCount(
        licenseProgramType As ProgramType,
        tokenType As ModuleTokenType) As UInt16 Implements ILicensingClient.GetPurchasedTokenCount

        ' Before GetSchoolTokenInformation has run, the table is empty and every module returns 0
        ' here.
        If licenseProgramType = ProgramType.None OrElse Not _licensedModules.ContainsKey(tokenType) Then _
            Return 0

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

    Public Function GetRegistrationCodeNumber() As String Implements ILicensingClient.GetRegistrationCodeNumber
        Throw New NotImplementedException("GetRegistrationCodeNumber" & DoesNotApply)
    End Function


    Public Function GetResetCode(userName As String) As ArrayList Implements ILicensingClient.GetResetCode
        ' Results should be - salt, resetCode, created timestamp

        If String.IsNullOrEmpty(userName) Then Throw New ArgumentNullException(NameOf(userName))

        Dim request = New zalnevel.select.aws.licensing.dto.Request.ResetCodeRequest() With {
            .IKN = _ikn,
            .UserName = userName,
            .TimeStamp = _lsDal.GetTimeStamp()
                }
        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.ResetCodeResponse)(NameOf(GetResetCode),
                                                                                    "v1/resetCode",
                                                                                    request)
        ' Failure still returns three elements, so callers can index 0 to 2 without a count check.
        If serviceResponse Is Nothing OrElse serviceResponse.Response.Status.HasError Then _
            Return New ArrayList From {"", "", ""}

        ' Element order is salt, reset code, then created time, as the comment at the top of the
        ' method lists.
        Return New ArrayList From {serviceResponse.Response.Salt, serviceResponse.Response.ResetCode,
                                   serviceResponse.Response.Created}
    End Function

    ''' <summary>
    ''' Fetches the program license, the licensed-module table and the school token list in one call
    ''' and replaces all three local copies. Returns the refreshed school token list, or a new empty
    ''' list on failure with the local state left untouched.
    ''' </summary>
    Public Function GetSchoolTokenInformation() As ArrayList Implements ILicensingClient.GetSchoolTokenInformation
        Dim request = New zalnevel.select.aws.licensing.dto.Request.SchoolTokenRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp()
                }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.SchoolTokenResponse)(
                                        NameOf(GetSchoolTokenInformation),
                                        "v1/schoolTokenInformation",
                                        request)
        If serviceResponse Is Nothing OrElse serviceResponse.Response.Status.HasError Then
            Return New ArrayList()
        End If

        Dim objectConverter As New ObjectConverter
        ' The license is replaced before the module table is rebuilt, so a JSON error further down
        ' leaves the new license with a partly filled table.
        _zalnevelLicense = _
            objectConverter.DtoProgramLicenseToLicensingProgramLicense(serviceResponse.Response.ZalnevelLicense)

        ' Clear, then update licensedModules collection from json data.
        _licensedModules.Clear()
        For Each licensedModuleObject In serviceResponse.Response.LicensedModules
            ' Each element is turned back into text with ToString and deserialized with
            ' Newtonsoft.Json into the typed object.
            Dim modLic = JsonConvert.DeserializeObject(Of ModuleLicense)(licensedModuleObject.ToString())
            ' Licensed modules key is a ModuleToken enumerator value.
            _licensedModules.Add(modLic.TokenType, modLic)
        Next

        ' Clear, then update schoolTokenList from json data.
        If _schoolTokenList IsNot Nothing Then
            _schoolTokenList.Clear()
        Else
            _schoolTokenList = New ArrayList()
        End If

        For Each schoolTokenObject In serviceResponse.Response.SchoolTokenList
            Dim schoolTokenData = JsonConvert.DeserializeObject(Of SchoolLicense)(schoolTokenObject.ToString())
            _schoolTokenList.Add(schoolTokenData)
        Next
        ' The list returned is the field itself, not a copy.
        Return _schoolTokenList
    End Function

    Public Function GetSecurityQuestionListAndAnsweredQuestions(username As String) As SecurityQuestionList _
            Implements ILicensingClient.GetSecurityQuestionListAndAnsweredQuestions
        ' Nothing becomes an empty string before it is sent.
        If username Is Nothing Then username = String.Empty
        ' Can have value of a String.Empty. 

        Dim request = New zalnevel.select.aws.licensing.dto.Request.SecurityQuestionListRequest() With {
            .IKN = _ikn,
            .UserName = username,
            .TimeStamp = _lsDal.GetTimeStamp()
                }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.SecurityQuestionListResponse)(
                                            NameOf(GetSecurityQuestionListAndAnsweredQuestions),
                                            "v1/securityQuestionsAndAnswerIds",
                                            request)
        ' Transport failure yields a list with no questions and no answers rather than Nothing; an
        ' error status is not tested.
        If serviceResponse Is Nothing Then _
            Return New SecurityQuestionList(New ArrayList, New ArrayList)

        ' Process the QuestionList ArrayList for the SecurityQuestionList 
        Dim secQuestList = New ArrayList(serviceResponse.Response.SecurityQuestions.Count)
        For Each questionItem In serviceResponse.Response.SecurityQuestions
            ' Each question is deserialized from its JSON text and copied into a SecurityQuestion
            ' by id and text.
            Dim questionObj = JsonConvert.DeserializeObject(Of zalnevel.select.aws.licensing.dto.SecurityQuestion)(
                                  questionItem.ToString())
            Dim newSecurityQuestion As New SecurityQuestion(questionObj.QuestionId, questionObj.QuestionText)
            secQuestList.Add(newSecurityQuestion)
        Next

        ' answeredQuestionList holds the two answered question ids, or is empty if none were found
        Dim answeredQuestionList = New ArrayList(2)
        ' Process the answeredQuestionList from the serviceRequest for the SecurityQuestionList
        If serviceResponse.Response.AnsweredQuestions IsNot Nothing AndAlso serviceResponse.Response.AnsweredQuestions.Count > 0 Then
            ' Only the first entry of the answered questions is used
            Dim questionObj = JsonConvert.DeserializeObject(Of zalnevel.select.aws.licensing.dto.AnsweredQuestions)(
                                  serviceResponse.Response.AnsweredQuestions.Item(0).ToString())
            ' The two answer ids are added in order, so callers get either an empty list or
            ' exactly two ids.
            If questionObj IsNot Nothing Then
                answeredQuestionList.Add(questionObj.answerId1)
                answeredQuestionList.Add(questionObj.answerId2)
            End If
        End If
        Return New SecurityQuestionList(secQuestList, answeredQuestionList)
    End Function

    Public Function GetServerTime() As DateTime Implements ILicensingClient.GetServerTime
        Dim request = New zalnevel.select.aws.licensing.dto.Request.ServerTimeRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp()
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.ServerTimeResponse)(NameOf(GetServerTime),
                                                                                     "v1/serverTime",
                                                                                     request)
        ' New DateTime() is DateTime.MinValue, which callers can test for to spot a failed call.
        If serviceResponse Is Nothing Then Return New DateTime()

        Return serviceResponse.Response.ServerDateTime
    End Function


    Public Function HasResetCode(userName As String) As Boolean Implements ILicensingClient.HasResetCode
        If String.IsNullOrEmpty(userName) Then Throw New ArgumentNullException(NameOf(userName))

        Dim request = New zalnevel.select.aws.licensing.dto.Request.HasResetCodeRequest() With {
            .IKN = _ikn,
            .UserName = userName,
            .TimeStamp = _lsDal.GetTimeStamp()
                }
        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.HasResetCodeResponse)(NameOf(HasResetCode),
                                                                                       "v1/hasResetCode",
                                                                                       request)
        ' Transport failure and error status both read as no reset code.
        If serviceResponse Is Nothing OrElse serviceResponse.Response.Status.HasError Then Return False

        Return serviceResponse.Response.HasResetCode
    End Function

    ''' <summary>
    ''' Re-authenticates a user who is already logged on, for unlocking the screen, through
    ''' v1/relogin. Failures come back as a ReLoginResponse with a message instead of an exception,
    ''' and success leaves _currentUser and the connection strings as they were.
    ''' </summary>
    Public Function ReLogin(userName As String, password As String) As ReLoginResponse Implements ILicensingClient.ReLogin

        If String.IsNullOrEmpty(userName) Then Throw New ArgumentNullException("username")
        If String.IsNullOrEmpty(password) Then Throw New ArgumentNullException(NameOf(password))
        ' Verify that the instance has been initialized.
        If Not Me.IsConnected Then Throw New ApplicationException(Licensing.ApiErr & "not configured and connected")

        ' Only an existing logon can be renewed; with none, no request is sent.
        If Not IsLoggedOn Then Return GetReLoginResponse(False, "Login failed: the user must already be logged in to relogin\unlock Zalnevel.")

        ' Both flags are cleared before the request, so a device logon ends here even if the
        ' relogin later fails.
        _loggedOnAsDevice = False
        _forcePasswordChange = False

        ' Unlike Logon, no LoggedOnUserName is sent.
        Dim request = New zalnevel.select.aws.licensing.dto.Request.LoginRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .UserName = userName,
            .Password = password,
            .MachineName = Environment.MachineName,
            .MachineId = MachineId
        }
        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.LoginResponse)(NameOf(ReLogin),
                                                                                "v1/relogin",
                                                                                request)
        If serviceResponse Is Nothing Then Return GetReLoginResponse(False, "Unable to ReLogin there was an error on the server.")

        If serviceResponse.Response.Status.HasError Then
            _logger.WriteToLog("[ReLogin] response: " & serviceResponse.Response.Status.Message)
            Dim message = serviceResponse.Response.Status.Message.ToLower.Trim
            message = message.TrimEnd("."c)

            Dim errMessage As String

            ' The mapping is close to Logon's but not the same: "username is not active" is
            ' matched anywhere in the text, two extra cases send the user to the main login
            ' screen, and the prefix test is "unable to update".
            If message.Equals("user not found") OrElse message.Equals("invalid credentials") Then
                errMessage = "Login failed: username and/or password is incorrect."
            ElseIf message.EndsWith("too many invalid login attempts") Then
                errMessage = serviceResponse.Response.Status.Message
            ElseIf message.StartsWith("user record is locked") Then
                errMessage = serviceResponse.Response.Status.Message _
                             & "," & (Environment.NewLine) _
                             & "or you may contact a System Supervisor to have your user account unlocked."
            ElseIf message.Contains("username is not active") Then
                errMessage = "Login failed: user account associated with username is not active."
            ElseIf message.Equals("user not currently logged on") Then
                errMessage = "Login failed: The user must login from the main login screen."
            ElseIf message.Equals("password still in old format") Then
                errMessage = "Login failed: there was an issue with the password." _
                             & (Environment.NewLine) _
                             & "The user must login from the main login screen."
            ElseIf message.EndsWith("licensing problems") Then
                errMessage = serviceResponse.Response.Status.Message
            ElseIf message.StartsWith("unable to update") Then
                errMessage = serviceResponse.Response.Status.Message & ", an error occured on the server."
            Else
                errMessage = "Login failed: The user must login from the main login screen."
            End If
            Return GetReLoginResponse(False, errMessage)

        End If
        ' No ProcessLoginResponse here, so a successful relogin keeps the principal from the first
        ' logon.
        Return GetReLoginResponse(True, "")
    End Function

    Private Function GetReLoginResponse(isSuccess As Boolean, errMessage As String) As ReLoginResponse
        Return New ReLoginResponse(isSuccess, errMessage)
    End Function

    ''' <summary>
    ''' Resets a stored user's password by sending a new credential made from the lower-cased user
    ''' name with a fresh salt, together with the user's current salt. Returns the service's success
    ''' flag, or False on transport failure.
    ''' </summary>
    Public Function ResetPassword(zalnevelUserId As Integer) As Boolean Implements ILicensingClient.ResetPassword
        ' Only negative ids throw here; 0 is caught after the user is loaded.
        If zalnevelUserId < 0 Then Throw New ArgumentOutOfRangeException(NameOf(zalnevelUserId))

        Dim zalnevelUserInfo As New ZalnevelUserInfo(zalnevelUserId, ConnectionString)
        ' A ZalnevelUserId of 0 after loading means no user was found. A requested id of 0
        ' therefore always ends here with an exception.
        If zalnevelUserInfo.ZalnevelUserId = 0 Then _
            Throw New InvalidOperationException(String.Format("Zalnevel User for UserID: {0}, not found.", zalnevelUserId))

        ' Default = base64 encoding of "IsNewUser" if CurrentPasswordSalt is nothing 
        Dim currentPasswordSalt = Convert.ToBase64String(Encoding.ASCII.GetBytes("IsNewUser"))
        ' A user with no stored salt keeps the default value built above.
        If zalnevelUserInfo.CurrentPasswordSalt IsNot Nothing Then _
           currentPasswordSalt = Convert.ToBase64String(zalnevelUserInfo.CurrentPasswordSalt)

        ' The new credential is the user name itself, lower-cased: a user named "Admin" gets the
        ' hash of "admin" under a new salt.
        Dim credential = HashStringWithNewSalt(zalnevelUserInfo.ZalnevelUserName.ToLower)

        Dim request = New zalnevel.select.aws.licensing.dto.Request.ResetPasswordUserIdRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .ZalnevelUserId = zalnevelUserId,
            .MachineName = Environment.MachineName,
            .Salt = Convert.ToBase64String(credential.SaltBytes),
            .Hash = Convert.ToBase64String(credential.HashBytes),
            .CurrentPasswordSalt = currentPasswordSalt
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.BooleanResponse)(NameOf(ResetPassword),
                                                                                  "v1/resetPasswordUserId",
                                                                                  request)

        If serviceResponse Is Nothing Then Return False

        Return serviceResponse.Response.IsSuccess
    End Function

    ''' <summary>
    ''' Resets by user name for someone not logged on, with the same name-derived credential as the
    ''' id overload. Returns False without a call while a user or device is logged on.
    ''' </summary>
    Public Function ResetPassword(username As String) As Boolean Implements ILicensingClient.ResetPassword
        If String.IsNullOrEmpty(username) Then Throw New ArgumentNullException(NameOf(username))

        ' Don't allow users to reset their password if they are logged in, and not on JustCheckIn
        If _loggedOnAsDevice OrElse IsLoggedOn Then Return False

        ' When coming from ForgotPassword, _currentUsername is not populated
        Dim currentPasswordSalt = Convert.ToBase64String(Encoding.ASCII.GetBytes("IsNewUser"))
        ' Lower-casing makes the credential the same for "Admin" and "admin".
        Dim credential = HashStringWithNewSalt(username.ToLower)

        Dim request = New zalnevel.select.aws.licensing.dto.Request.ResetPasswordUserNameRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .UserName = username,
            .MachineName = Environment.MachineName,
            .Salt = Convert.ToBase64String(credential.SaltBytes),
            .Hash = Convert.ToBase64String(credential.HashBytes),
            .CurrentPasswordSalt = currentPasswordSalt
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.BooleanResponse)(NameOf(ResetPassword),
                                                                                  "v1/resetPasswordUserName",
                                                                                  request)

        If serviceResponse Is Nothing Then Return False

        Return serviceResponse.Response.IsSuccess
    End Function

    ''' <summary>
    ''' Like the user-name overload, but the service also checks the two security answers before
    ''' resetting.
    ''' </summary>
    Public Function ResetPassword(
        username As String,
        securityQuestionAnswer1 As String,
        securityQuestionAnswer2 As String) As Boolean Implements ILicensingClient.ResetPassword
        If String.IsNullOrEmpty(username) Then Throw New ArgumentNullException(NameOf(username))
        If String.IsNullOrEmpty(securityQuestionAnswer1) Then _
            Throw New ArgumentNullException(NameOf(securityQuestionAnswer1))
        If String.IsNullOrEmpty(securityQuestionAnswer2) Then _
            Throw New ArgumentNullException(NameOf(securityQuestionAnswer2))

        ' Don't allow users to reset their password if they are logged in, and not on JustCheckIn
        If _loggedOnAsDevice OrElse IsLoggedOn Then Return False

        ' When coming from ForgotPassword, _currentUsername is not populated
        Dim currentPasswordSalt = Convert.ToBase64String(Encoding.ASCII.GetBytes("IsNewUser"))
        ' The credential is built from the lower-cased user name, as in the other reset overloads.
        Dim credential = HashStringWithNewSalt(username.ToLower)

        Dim request = New zalnevel.select.aws.licensing.dto.Request.ResetPasswordSecurityQuestionsRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .UserName = username,
            .MachineName = Environment.MachineName,
            .Salt = Convert.ToBase64String(credential.SaltBytes),
            .Hash = Convert.ToBase64String(credential.HashBytes),
            .SecurityQuestionAnswer1 = securityQuestionAnswer1,
            .SecurityQuestionAnswer2 = securityQuestionAnswer2,
            .CurrentPasswordSalt = currentPasswordSalt
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.BooleanResponse)(NameOf(ResetPassword),
                                                                                  "v1/resetPasswordSecurityQuestions",
                                                                                  request)

        If serviceResponse Is Nothing Then Return False

        Return serviceResponse.Response.IsSuccess
    End Function


    ''' <summary>
    ''' Needs a user principal; device logons and logged-off clients get the message string instead
    ''' of a repair run.
    ''' </summary>
    Public Function RunRepair() As String Implements ILicensingClient.RunRepair
        If _currentUser Is Nothing Then Return ("You must be logged in to run Repair!")
        Dim zalnevelUserId = CType(_currentUser.Identity, ZalnevelIdentity).ZalnevelUserId
        ' v10.3 Only
        Dim repairHelper As New RepairHelper(zalnevelUserId, _zalnevelLicense.DatabaseVersion)
        Return repairHelper.RunRepair()
    End Function


    Public Function SaveResetCode(
        zalnevelUserId As Integer,
        salt As String,
        encryptedPassword As String,
        serverTime As DateTime
                                   ) As Boolean Implements ILicensingClient.SaveResetCode
        ' Every guard here throws ArgumentOutOfRangeException, even for empty strings.
        If zalnevelUserId < 1 Then Throw New ArgumentOutOfRangeException(NameOf(zalnevelUserId))
        If String.IsNullOrEmpty(salt) Then Throw New ArgumentOutOfRangeException(NameOf(salt))
        If String.IsNullOrEmpty(encryptedPassword) Then Throw New ArgumentOutOfRangeException(NameOf(encryptedPassword))
        ' Dates are compared without time: if today is the 10th, a serverTime on the 9th passes
        ' and one on the 8th throws.
        If serverTime.Date < Today.Date.AddDays(-1) Then Throw New ArgumentOutOfRangeException(NameOf(serverTime))


        Dim request = New zalnevel.select.aws.licensing.dto.Request.SaveResetCodeRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .UserId = zalnevelUserId,
            .Salt = salt,
            .EncryptedPassword = encryptedPassword,
            .ServerTime = serverTime
                }

        Dim serviceResponse As ServiceResponse(Of zalnevel.select.aws.licensing.dto.Response.BooleanResponse) _
            = Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.BooleanResponse)(NameOf(SaveResetCode),
                                                                                   "v1/saveResetCode",
                                                                                   request)
        If serviceResponse Is Nothing OrElse serviceResponse.Response.Status.HasError Then Return False

        Return serviceResponse.Response.IsSuccess
    End Function

    ''' <summary>
    ''' Reports whether any client file differs from the server's list, always logging the lists.
    ''' Unforced checks are limited to one per 600 seconds and return False in between; any
    ''' exception gives False.
    ''' </summary>
    Public Function ServerHasUpdates(forceCheck As Boolean) As Boolean Implements ILicensingClient.ServerHasUpdates
        Try

            If Not IsConnected Then Return False

            If Not forceCheck AndAlso _lastLocalUpdateCheck > DateTime.MinValue Then
                ' Use a very short interval to prevent uneccessary load on Licensing server.
                If DateTime.UtcNow.Subtract(_lastLocalUpdateCheck).TotalSeconds < 600 Then Return False
            End If

            ' Passing True writes both file lists and the result to the log on every check that
            ' reaches the service.
            Dim filesThatNeedUpdating As List(Of FileList) = GetListOfClientFilesThatNeedUpdating(True)
            Dim count = 0
            If filesThatNeedUpdating IsNot Nothing Then count = filesThatNeedUpdating.Count
            ' Only update if a check was not forced.
            If Not forceCheck Then _lastLocalUpdateCheck = DateTime.UtcNow
            Return (count <> 0)
        Catch
            Return False
        End Try
    End Function

    Public Function UnlockUser(zalnevelUserId As Integer) As Boolean Implements ILicensingClient.UnlockUser
        ' Only negative ids throw; 0 is passed to the service.
        If zalnevelUserId < 0 Then Throw New ArgumentOutOfRangeException(NameOf(zalnevelUserId))

        Dim request = New zalnevel.select.aws.licensing.dto.Request.UnlockUserRequest() With {
            .IKN = _ikn,
            .ZalnevelUserId = zalnevelUserId,
            .MachineName = Environment.MachineName,
            .TimeStamp = _lsDal.GetTimeStamp()
        }

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.BooleanResponse)(NameOf(UnlockUser),
                                                                                  "v1/unlockUser",
                                                                                  request)

        If serviceResponse Is Nothing Then Return False

        Return serviceResponse.Response.IsSuccess
    End Function


    ''' <summary>
    ''' Tells the service whether this machine's lock screen is showing, for the device or the
    ''' current user. It returns True in every path, and only a "Time Drift Error" status raises an
    ''' event.
    ''' </summary>
    Public Function StatusUpdate(isLockScreenVisible As Boolean) As Boolean Implements ILicensingClient.StatusUpdate
        ' Don't update status if not on JustCheckIn, and user is not logged on
        If Not _loggedOnAsDevice And _currentUser Is Nothing Then Return True

        Dim request = New zalnevel.select.aws.licensing.dto.Request.StatusUpdateRequest() With {
            .IKN = _ikn,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .MachineId = MachineId,
            .IsScreenLocked = isLockScreenVisible
                }

        If _loggedOnAsDevice Then
            ' -1 is designated as device userid.
            request.UserId = -1
        Else
            ' The guard above means this branch runs only with a non-Nothing _currentUser.
            request.UserId = CType(_currentUser.Identity, ZalnevelIdentity).ZalnevelUserId
        End If

        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.BooleanResponse)(NameOf(StatusUpdate),
                                                                                  "v1/statusUpdate",
                                                                                  request)

        If serviceResponse Is Nothing Then Return True

        ' The exact, case-sensitive message "Time Drift Error" is the only status turned into an
        ' event; other error statuses are ignored.
        If serviceResponse.Response.Status.HasError AndAlso
           serviceResponse.Response.Status.Message = "Time Drift Error" Then
            RaiseEvent ErrorEncountered(
                New Exception(Licensing.ApiErr & "StatusUpdate is reporting a Time Drift Error." &
                              Environment.NewLine &
                              Environment.NewLine &
                              "The clock on your computer is not accurate." &
                              Environment.NewLine &
                              "Please correct your clock to avoid login errors."))
        End If

        ' To avoid problems, don't check boolean response value (.IsSuccess)
        Return True
    End Function


    ''' <summary>
    ''' Returns False for device logons and when no one is logged on. Question ids of 0 pass the
    ''' range checks. The password hash sent is the given password hashed with the current user's stored salt.
    ''' </summary>
    Public Function UpdateSecurityQuestionsAndAnswers(
        password As String,
        securityQuestionId1 As Integer,
        securityQuestionAnswer1 As String,
        securityQuestionId2 As Integer,
        securityQuestionAnswer2 As String) As Boolean Implements ILicensingClient.UpdateSecurityQuestionsAndAnswers
        ' Question ids are only checked for being negative.
        If String.IsNullOrEmpty(password) Then Throw New ArgumentNullException(NameOf(password))
        If securityQuestionId1 < 0 Then Throw New ArgumentOutOfRangeException(NameOf(securityQuestionId1))
        If String.IsNullOrEmpty(securityQuestionAnswer1) Then _
            Throw New ArgumentNullException(NameOf(securityQuestionAnswer1))
        If securityQuestionId2 < 0 Then Throw New ArgumentOutOfRangeException(NameOf(securityQuestionId2))
        If String.IsNullOrEmpty(securityQuestionAnswer2) Then _
            Throw New ArgumentNullException(NameOf(securityQuestionAnswer2))


        ' Don't allow users to update their security questions if not logged in or logged in as device        
        If _loggedOnAsDevice OrElse Not IsLoggedOn Then Return False

        ' Get the stored salt for the current user, to hash the given password with
        Dim userInfo As New ZalnevelUserInfo(_currentUsername, ConnectionString)

        Dim request = New zalnevel.select.aws.licensing.dto.Request.UpdateSecurityQuestionsRequest() With {
            .IKN = _ikn,
            .MachineName = Environment.MachineName,
            .TimeStamp = _lsDal.GetTimeStamp(),
            .QuestionId1 = securityQuestionId1,
            .Answer1 = securityQuestionAnswer1,
            .QuestionId2 = securityQuestionId2,
            .Answer2 = securityQuestionAnswer2,
            .UserName = _currentUsername,
            .PasswordHash = Convert.ToBase64String(HashPasswordWithExistingSalt(userInfo.CurrentPasswordSalt, password).HashBytes)
        }
        Dim serviceResponse =
            Me.ServiceRequest(Of zalnevel.select.aws.licensing.dto.Response.UpdateSecurityQuestionsResponse)(
                NameOf(UpdateSecurityQuestionsAndAnswers),
                "v1/updateSecurityQuestionsAnswers",
                request)
        If serviceResponse Is Nothing Then Return False
        ' Updated is passed through unchanged; a 200 with an error status is not tested
        ' separately.
        Return serviceResponse.Response.Updated
    End Function

#End Region

#Region " Events "

    Public Event Disconnected(reason As String) Implements ILicensingClient.Disconnected
    ''' <summary>
    ''' Raised by ServiceRequest, ProcessLoginResponse, ProcessConnectResponse and StatusUpdate, and
    ''' always logged by the handler at the end of the class.
    ''' </summary>
    Public Event ErrorEncountered(ex As Exception) Implements ILicensingClient.ErrorEncountered
    Public Event FileTransferProgressChanged(bytesSoFar As Long, bytesTotal As Long) _
        Implements ILicensingClient.FileTransferProgressChanged
    Public Event InformationMessage(information As String) Implements _
            ILicensingClient.InformationMessage
    Public Event Kicked(kickMessage As String) Implements ILicensingClient.Kicked

#End Region

#Region " Properties and methods that applies to ClientAPI but not to ClientLicensing, These should be in ILicensingClient eventually "

    Private Function GetLoggedOnUsername() As String
        Dim domainPrefix As String = ""
        If Not String.IsNullOrEmpty(Environment.UserDomainName) Then
            domainPrefix = Environment.UserDomainName & "\"
        End If
        Return String.Format("{0}{1}", domainPrefix, Environment.UserName)
    End Function

    ''' <summary>
    ''' Stores the converted program license and the banner, then sets _isInitialized last. A
    ''' conversion exception raises ErrorEncountered and leaves IsConnected false.
    ''' </summary>
    Private Sub ProcessConnectResponse(response As zalnevel.select.aws.licensing.dto.Response.ConnectResponse)
        Try
            Dim objectConverter As New ObjectConverter()
            _zalnevelLicense = objectConverter.DtoProgramLicenseToLicensingProgramLicense(response.ProgramLicense)
            _serverBanner = response.ServerBanner
            _isInitialized = True
        Catch ex As Exception
            RaiseEvent ErrorEncountered(New Exception("Unexpected error processing Connect response", ex))
        End Try
    End Sub

    ''' <summary>
    ''' Hashes the files under the application directory into _clientFileChecksums, with the trimmed
    ''' directory passed both as the folder to scan and as the base path. Exceptions are swallowed,
    ''' and the Finally block sets the event so the waiting caller is released either way.
    ''' </summary>
    Private Sub ClientFileChecksumsThreadProc(state As Object)
        Try
            Dim clientPath = My.Application.Info.DirectoryPath
            ' Trimming the trailing backslash gives the base path a fixed form for the helper.
            If (clientPath.EndsWith("\")) Then clientPath = clientPath.TrimEnd("\"c)

            DownloadHelper.ProcessFileHashesInDirectory(clientPath, _clientFileChecksums, clientPath)
        Catch ex As Exception
            ' Do Not call ReportExceptionToUser(ex) here -- infinite loop
        Finally
            ' The event is set whatever happened above; skipping it would leave
            ' GetListOfClientFilesThatNeedUpdating waiting forever.
            If _clientFilesChecksumEvent IsNot Nothing Then _clientFilesChecksumEvent.[Set]()
        End Try
    End Sub

    Private Sub LicensingClientApi_ErrorEncountered(ex As Exception) Handles Me.ErrorEncountered
        ' Handles the class's own event, so every ErrorEncountered raised here is logged even when
        ' no outside handler is attached.
        If ex IsNot Nothing Then _logger.WriteToLog("Error: " & ex.ToString())
    End Sub

    ''' <summary>
    ''' Records an event for the logged-on user and current school, using -1 where either is not a
    ''' positive number. It does nothing when no one is logged on, and a recording failure is logged
    ''' instead of thrown.
    ''' </summary>
    Private Sub InsertEventLog(severity As EventLogSeverity, logType As EventLogType, message As String)
        If Not IsLoggedOn Then Return

        Dim schoolId As Integer = -1
        If Me.SchoolID > 0 Then schoolId = Me.SchoolID

        Dim zalnevelUserId As Integer = -1
        If _currentUser IsNot Nothing AndAlso _currentUser.Identity IsNot Nothing Then
            zalnevelUserId = DirectCast(_currentUser.Identity, ZalnevelIdentity).ZalnevelUserId
            ' Ids of 0 or below are normalized to -1, the same value used when no identity is
            ' available.
            If zalnevelUserId < 1 Then zalnevelUserId = -1
        End If

        Dim component As EventLogComponent = EventLogComponent.LicensingClient
        Try
            DataTypes.EventLog.RecordEvent(severity, logType, component, zalnevelUserId, schoolId, message)

        Catch ex As Exception
            _logger.WriteToLog("[InsertEventLog] " & message & " Error: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Hashes a password with a salt already on record, returning the given salt array with the new
    ''' hash. ChangePassword and UpdateSecurityQuestionsAndAnswers use it to reproduce stored hashes
    ''' for comparison.
    ''' </summary>
    Private Function HashPasswordWithExistingSalt(salt As Byte(), plainTextPassword As String) As SaltAndHash
        Dim clientHash As New ClientPasswordHash()
        Dim hashAndSalt As New SaltAndHash(salt, clientHash.HashPassword(salt, plainTextPassword))
        clientHash.ClearBytes()
        Return hashAndSalt
    End Function

    ''' <summary>
    ''' Hashes text with a salt made by ClientPasswordHash. The salt and hash are cloned before
    ''' ClearBytes, so the returned arrays are copies that nothing done to the hasher afterwards can
    ''' change.
    ''' </summary>
    Private Function HashStringWithNewSalt(plainTextToHash As String) As SaltAndHash
        Dim clientHash As New ClientPasswordHash(plainTextToHash)
        Dim hashAndSalt As New SaltAndHash(DirectCast(clientHash.SaltBytes.Clone, Byte()),
                                           DirectCast(clientHash.HashBytes.Clone, Byte()))
        clientHash.ClearBytes()
        Return hashAndSalt
    End Function

#End Region

#Region "Implement IDisposable"

    ''' <summary>
    ''' Disposes through the private overload and removes the object from the finalizer queue.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With disposing True it first disconnects, which may send a logout to the service, then
    ''' disposes the logger, which runs on every call whatever the flag.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If disposing Then
            Disconnect()
        End If

        If _logger IsNot Nothing Then _logger.Dispose()
    End Sub

#End Region
#End Region

End Class
