''' <summary>
''' Declares the contract a licensing client must fulfill: read-only properties exposing connection,
''' logon, registration and per-module licensing state, five events that carry a reason string, an
''' exception, byte progress counts or message strings, and methods for connecting, logging on,
''' managing users and passwords, handling backups and exchanging client and update files. Callers
''' act through the methods and receive results from return values, while events deliver notices the
''' caller did not request. Implementers must also supply Dispose, since the interface inherits
''' IDisposable. It is marked non-CLS-compliant because members such as the UShort result of
''' GetPurchasedTokenCount use types outside the Common Language Specification.
''' </summary>
<CLSCompliant(False)>
Public Interface ILicensingClient
    Inherits IDisposable

#Region " Public Properties "
    ReadOnly Property AuthenticatedUser As Security.ZalnevelPrincipal
    ReadOnly Property ClientAccessLicenseCount As Integer
    ReadOnly Property ConnectionString As String
    ReadOnly Property ConnectionStringForReporting As String
    ReadOnly Property DatabaseAndServerVersionsAreCompatible As Boolean
    ReadOnly Property DatabaseId As String
    ReadOnly Property DatabaseServerVersionDescription As String
    ReadOnly Property ForceFormClose As Boolean
    ReadOnly Property ForcePasswordChange As Boolean
    ReadOnly Property ForceRegistrationDate As Date
    ReadOnly Property HasDatabaseFailoverPartner As Boolean
    ReadOnly Property InstallationId As String
    ReadOnly Property IsApi As Boolean
    ReadOnly Property IsConnected As Boolean
    ReadOnly Property IsDatabaseOurInstall As Boolean
    ReadOnly Property IsDisconnecting As Boolean
    ReadOnly Property IsLoggedOn As Boolean
    ReadOnly Property IsRegistered As Boolean
    ReadOnly Property IsRegisteredPrimary As Boolean
    ReadOnly Property IsRegisteredSecondary As Boolean
    ''' <summary>
    ''' These nine module flags are mirrored one-for-one by the OrganizationLicensedFor properties
    ''' below, so adding a module means adding a member to both sets and implementing both in every
    ''' class that implements this interface.
    ''' </summary>
    ReadOnly Property LicensedForActivityManager As Boolean
    ReadOnly Property LicensedForAgencyAccounting As Boolean
    ReadOnly Property LicensedForAttendanceTracker As Boolean
    ReadOnly Property LicensedForEmployeeData As Boolean
    ReadOnly Property LicensedForExpensesAndLedger As Boolean
    ReadOnly Property LicensedForFamilyAccounting As Boolean
    ReadOnly Property LicensedForFamilyData As Boolean
    ReadOnly Property LicensedForMealTracker As Boolean
    ReadOnly Property LicensedForPayroll As Boolean
    ReadOnly Property LicenseType As MessageTypes.ProgramType
    ReadOnly Property LicensingProblems As Boolean
    ReadOnly Property LocalEndPointAddress As Byte()
    ReadOnly Property MachineId As String
    ReadOnly Property NextRegistrationDate As Date
    ReadOnly Property OrganizationLicensedForActivityManager As Boolean
    ReadOnly Property OrganizationLicensedForAgencyAccounting As Boolean
    ReadOnly Property OrganizationLicensedForAttendanceTracker As Boolean
    ReadOnly Property OrganizationLicensedForEmployeeData As Boolean
    ReadOnly Property OrganizationLicensedForExpensesAndLedger As Boolean
    ReadOnly Property OrganizationLicensedForFamilyAccounting As Boolean
    ReadOnly Property OrganizationLicensedForFamilyData As Boolean
    ReadOnly Property OrganizationLicensedForMealTracker As Boolean
    ReadOnly Property OrganizationLicensedForPayroll As Boolean
    ''' <summary>
    ''' The only property callers can set; every other property here is ReadOnly, so an
    ''' implementation needs a setter for this one alone.
    ''' </summary>
    Property RaiseFileTransferProgressEvents As Boolean
    ReadOnly Property RegistrationForced As Boolean
    ReadOnly Property RegistrationWarning As Boolean
    ReadOnly Property RemoteEndPoint As Net.EndPoint
    ReadOnly Property SchoolID As Integer
    ReadOnly Property ServerAddress As String
    ReadOnly Property ServerBanner As String
    ReadOnly Property ServerEndPoint As String
    ReadOnly Property ServerPort As Integer
    ReadOnly Property ServerVersion As Version
    ReadOnly Property TokenLicense As String
    ''' <summary>
    ''' Reading a missing key through the Dictionary indexer throws KeyNotFoundException, so callers
    ''' that cannot be sure a key exists should use TryGetValue or ContainsKey.
    ''' </summary>
    ReadOnly Property UpdateFileUriLookup As Dictionary(Of String, String)
#End Region


#Region " Public Events "
    ''' <summary>
    ''' Every implementer must declare all five events with these exact parameter lists; callers
    ''' subscribe with AddHandler or through a WithEvents variable typed as this interface.
    ''' </summary>
    Event Disconnected(ByVal reason As String)
    Event ErrorEncountered(ByVal ex As Exception)
    ''' <summary>
    ''' Long counts keep transfer sizes above Integer.MaxValue, 2,147,483,647 bytes, representable.
    ''' </summary>
    Event FileTransferProgressChanged(ByVal bytesSoFar As Long, ByVal bytesTotal As Long)
    Event InformationMessage(ByVal information As String)
    Event Kicked(ByVal kickMessage As String)
#End Region


#Region " Public Methods "
    Sub ChangeSchool(ByVal schoolIdToChangeTo As Integer)
    Sub Disconnect()
    Sub DownloadServerBasedClientInstallFile(filename As String)
    Sub KickUser(ByVal endPoint As String, ByVal message As String)
    Sub Logon(ByVal username As String, ByVal password As String)
    Sub LogonAsDevice(ByVal deviceId As String, ByVal description As String)
    Sub Logout()
    Sub MessageUser(ByVal endPoint As String, ByVal message As String)
    ''' <summary>
    ''' Shaped as a (sender, e) handler so it can be attached with AddHandler to the
    ''' My.Computer.Network.NetworkAvailabilityChanged event, whose arguments are
    ''' Devices.NetworkAvailableEventArgs.
    ''' </summary>
    Sub NetworkAvailabilityChanged(sender As Object, e As Devices.NetworkAvailableEventArgs)
    Sub NotifyServerUpdateUploadComplete()
    Sub RegisterZalnevel(ByVal password As String)
    Sub RestoreDatabase(ByVal backupFileToRestore As String)
    Sub UpdateLicenseInformation(ByVal installKey As String, ByVal tokenKey As String)
    ''' <summary>
    ''' The ArrayList parameter is untyped, so the element type is settled only between caller and
    ''' implementation, not by this contract.
    ''' </summary>
    Sub UpdateTokenUsage(ByVal modifiedTokens As ArrayList)
    Sub UploadClientUpdate(ByVal filename As String)
    Sub UploadDatabaseBackupFile(ByVal filename As String)
    Sub InitializeBackupManager()
    ''' <summary>
    ''' Like the other ArrayList results here, the elements come back as Object and callers must
    ''' cast them to whatever the implementation stores.
    ''' </summary>
    Function BackupDatabase() As ArrayList
    Function ChangePassword(ByVal oldPassword As String, ByVal newPassword As String) As Boolean
    Function Connect() As Boolean
    Function DeleteResetCode(ByVal userName As String) As Boolean
    Function DownloadDatabaseBackupFile(filename As String, ByVal targetFilePath As String) As String
    Function GetBackupFileList() As ArrayList
    Function GetDestinations(ByVal userName As String) As List(Of PasswordResetInfo)
    Function GetIKN() As String
    Function GetLastLoggedInSchoolName(ByVal zalnevelUserId As Integer) As String
    Function GetListOfClientFiles() As List(Of MessageTypes.FileList)
    ''' <summary>
    ''' Calls made through this interface without an argument pass the False declared here; an
    ''' implementing method must also mark the parameter Optional.
    ''' </summary>
    Function GetListOfClientFilesThatNeedUpdating(Optional ByVal writeToLog As Boolean = False) As List(Of MessageTypes.FileList)
    Function GetLoggedOnUserList() As ArrayList
    Function GetOptionsDefaultValueByDescription(ByVal description As String) As String
    Function GetZalnevelUserId(ByVal userName As String) As Integer
    Function GetPurchasedTokenCount(ByVal licenseProgramType As MessageTypes.ProgramType, ByVal tokenType As ModuleTokenType) As UShort
    Function GetRegistrationCodeNumber() As String
    Function GetResetCode(ByVal userName As String) As ArrayList
    Function GetSchoolTokenInformation() As ArrayList
    Function GetSecurityQuestionListAndAnsweredQuestions(ByVal username As String) As MessageTypes.SecurityQuestionList
    Function GetServerTime() As Date
    Function HasResetCode(ByVal userName As String) As Boolean
    Function ReLogin(ByVal userName As String, ByVal password As String) As MessageTypes.ReLoginResponse
    ''' <summary>
    ''' Overloads are chosen by argument types: ResetPassword(42) binds here, ResetPassword("name")
    ''' binds to the one-String version, and three strings bind to the security-answer version.
    ''' </summary>
    Function ResetPassword(ByVal zalnevelUserId As Integer) As Boolean
    Function ResetPassword(ByVal username As String) As Boolean
    Function ResetPassword(ByVal username As String, ByVal securityQuestionAnswer1 As String, ByVal securityQuestionAnswer2 As String) As Boolean
    Function RunRepair() As String
    Function SaveResetCode(ByVal zalnevelUserId As Integer, ByVal salt As String, ByVal encryptedPassword As String, ByVal serverTime As Date) As Boolean
    Function ServerHasUpdates(ByVal forceCheck As Boolean) As Boolean
    Function StatusUpdate(ByVal isLockScreenVisible As Boolean) As Boolean
    Function UnlockUser(ByVal zalnevelUserId As Integer) As Boolean
    ''' <summary>
    ''' Carries two question-id and answer pairs in a single call, along with the password.
    ''' </summary>
    Function UpdateSecurityQuestionsAndAnswers(ByVal password As String, ByVal securityQuestionId1 As Integer, ByVal securityQuestionAnswer1 As String, ByVal securityQuestionId2 As Integer, ByVal securityQuestionAnswer2 As String) As Boolean
#End Region

End Interface
