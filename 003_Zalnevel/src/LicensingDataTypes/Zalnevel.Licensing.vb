Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Security.Principal
Imports Zalnevel.MessageTypes
Imports Zalnevel.Security

Namespace LicensingDataTypes

    ''' <summary>
    ''' This structure holds the information needed to communicate with the server. 
    ''' </summary>
    Public Structure ServerFinderInformation

        ''' <summary>
        ''' reference to the UDP client that does the broadcasting
        ''' </summary>
        ''' <remarks>This provides info about where it'll be listening for replies
        ''' and all that other fun UDP stuff.</remarks>
        Public BroadcastClient As UdpClient

        ''' <summary>
        ''' reference to the endpoint on the computer that is saying "I'm the server."
        ''' </summary>
        Public BroadcastEndPoint As Net.IPEndPoint

    End Structure

    ''' <summary>
    ''' In a default instance AccessGranted is False, so an unfilled response denies access.
    ''' </summary>
    Public Structure UserLimitCheckResponse

        Public AccessGranted As Boolean

        Public ProgramLimitIdentifier As String

        Public LimitDescription As String

    End Structure

End Namespace

Namespace MessageTypes


    <Serializable()> Public Structure LogonRequest

        ''' <remarks>This normally is the ZalnevelUserId and is what the secret
        ''' handshake logic uses to see if the signature is acceptable or not.</remarks>
        Public Username As String

        ''' <remarks>This doesn't actually matter all by itself, since it's not
        ''' being expressed in plain text. However, this is what has to match-up
        ''' with what the secret path password generator comes up with in order for
        ''' all of this stuff to end up matching up. So in that regard, it does
        ''' matter.</remarks>
        Public Password As String

        ''' <remarks>This just gives the server something to display / log.</remarks>
        Public LoggedOnUsername As String

        ''' <remarks>Again, this just gives the server something to display /log.</remarks>
        Public MachineName As String

        ''' <remarks>This insures that the client and server aren't trying to work in
        ''' different space/time continuums.</remarks>
        Public MachineDateTime As Date

        ''' <summary>
        ''' This is Nothing unless it is set explicitly, even when Password is filled.
        ''' </summary>
        Public PasswordBytes() As Byte

    End Structure

    ''' <summary>
    ''' Flags enum: each value is its own bit, so modules combine with Or, e.g. FamilyData Or
    ''' Payroll = 5. The Byte base allows only bits up to 128, and these bits are not the
    ''' ModuleTokenType numbers (Payroll is 4 here but PR is 7).
    ''' </summary>
    <Flags()> Public Enum ModuleType As Byte

        ''' <remarks>Note: Decimal conversion of this value is not equivalent to the
        ''' Module ID.</remarks>
        None = 0
        FamilyData = 1
        EmployeeData = 2
        Payroll = 4
        ExpensesAndLedger = 16

    End Enum

    ''' <summary>
    ''' Client and server must agree on these fields. In a default instance the two Version
    ''' fields are Nothing, ClientAccessLicenses is 0 and every licensed flag is False.
    ''' </summary>
    <Serializable()> Public Structure ProgramLicense

        Public DatabaseVersion As Version
        Public ServerVersion As Version

        Public DatabaseId As String
        Public InstallationId As String

        Public TokenLicense As String

        Public ClientAccessLicenses As Integer

        Public LicensingProblems As Boolean

        Public DatabaseServerVersionDescription As String

        Public DatabaseServerIsOurInstall As Boolean

        ''' <summary>
        ''' There is one flag for each ModuleTokenType code except None. MT and AT appear here
        ''' in the opposite order to the enum.
        ''' </summary>
        Public OrganizationLicensedForFD As Boolean
        Public OrganizationLicensedForFA As Boolean
        Public OrganizationLicensedForAG As Boolean
        Public OrganizationLicensedForMT As Boolean
        Public OrganizationLicensedForAT As Boolean
        Public OrganizationLicensedForED As Boolean
        Public OrganizationLicensedForPR As Boolean
        Public OrganizationLicensedForEL As Boolean
        Public OrganizationLicensedForAM As Boolean

    End Structure

    ''' <summary>
    ''' None = 0 is what an unset ProgramType field holds.
    ''' </summary>
    <Serializable()> Public Enum ProgramType As Byte
        None = 0
        Mini = 1
        Full = 2
    End Enum

    <Serializable()> Public Structure BroadcastResponse

        ''' <remarks>This is needed, since the server needs to be able to tell the
        ''' client just how modern it is.</remarks>
        Public BuildVersion As Version
        ''' <remarks>This is needed, since the server needs to be able to tell the
        ''' client just how modern it is.</remarks>
        Public BuildDate As Date

        ''' <remarks>This should be reflected as dotted quad format.</remarks>
        Public ListeningOn As Net.EndPoint

        ''' <remarks>This is important, since it allows a server administrator to
        ''' select the proper program if there are multiple servers running.</remarks>
        Public MachineName As String

        ''' <remarks>This is important, since it ensures version compatibility.</remarks>
        Public SQLServerVersion As String

        ''' <remarks>This is needed so shitty broadcasting connections aren't used,
        ''' especially by the Payroll Correction Utility.</remarks>
        Public InterfaceSpeed As Long

    End Structure

    ''' <summary>
    ''' CLSCompliant(False) is needed because Checksum is a UInt32, and unsigned types are not
    ''' part of the CLS.
    ''' </summary>
    <Serializable()> <CLSCompliant(False)> Public Structure FileList

        Public Filename As String

        ''' <remarks>The server provides this value to the client so that the client
        ''' can intelligently recognize when it needs to request a fresh copy of the
        ''' file from the server.</remarks>
        Public Checksum As UInt32

    End Structure

    <Serializable()> Public Structure KickUserRequest
        Public ClientEndPoint As String
        Public MessageFromKicker As String
    End Structure

    <Serializable()> Public Structure LockScreenRequest

        Public ScreenName As String

        ''' <remarks> Can be a PersonId or FileCabinetOId </remarks>
        Public TargetId As Integer

    End Structure

    <Serializable()> Public Structure LockScreenResponse

        Public ScreenName As String

        ''' <summary>
        ''' A default response has Granted False, so it reads as a refusal.
        ''' </summary>
        Public Granted As Boolean
        Public Owner As Net.EndPoint

        Public DenyReason As String

    End Structure

End Namespace

''' <remarks>Please ensure that the PeekMessageType function in the server 
''' OperationsCenter module returns some variation of the truth if any values are
''' added here.</remarks>
Public Enum MessageType As Byte

    ''' <summary>
    ''' Error sits at the top of the Byte range, away from the codes that count up from &amp;H0.
    ''' Added codes must stay below &amp;HFF, and existing numbers must not change while any
    ''' older client or server still sends them.
    ''' </summary>
    [Error] = &HFF

    ' connection related messages
    Connect = &H0
    LoginStepOne = &H1
    LoginFailed = &H2
    Logout = &H3

    ' operational messages
    LoggedOnUserList = &H4
    FileList = &H5
    FileTransfer = &H6
    ScreenLock = &H7
    ScreenUnlock = &H8
    SchoolChanged = &H9

    ' exceptional conditions
    Kick = &HA

    ' license stuff
    LicenseUpdate = &HB
    SchoolLicenseList = &HC

    ' ping stuff
    Ping = &HD
    ChangePassword = &HE
    Register = &HF
    TokenUsageUpdate = &H10
    CodeNumber = &H11
    PingReply = &H12

    BackupList = &H13
    InformationMessage = &H14

    DatabaseBackup = &H15
    DatabaseRestore = &H16
    DatabaseBackupTransferDownload = &H17
    DatabaseBackupTransferUpload = &H18

    LoginAsDevice = &H19
    ResetPassword = &H1A
    ClientUpdateFileUpload = &H1B
    ClientUpdateComplete = &H1C

    Repair = &H1D

    SecurityQuestionsList = &H1E
    UpdateSecurityQuestions = &H1F

    UnlockUser = &H20
    FeatureFlag = &H21

    HasResetCode = &H22

    ResetDestinations = &H23
    ZalnevelUserId = &H24

    GetServerTime = &H25

    SaveResetCode = &H26
    LastLoggedInSchoolName = &H27
    OptionsDefaultValue = &H28
    GetResetCode = &H29
    DeleteResetCode = &H2A
    ServerIKN = &H2B

    ''' <summary>
    ''' The second login step is not numbered next to LoginStepOne, so nothing should assume the
    ''' login codes are contiguous.
    ''' </summary>
    LoginStepTwo = &H2C
    ReLoginStepOne = &H2D
    ReLoginStepTwo = &H2E
    InitializeBackupManager = &H2F
    TokenUsageSummary = &H30

End Enum

''' <summary>
''' Plain sequential codes, not bit flags, so they must not be Or-combined. The display names
''' come from the System.ComponentModel Description attribute, and None has no description.
''' </summary>
Public Enum ModuleTokenType As Byte
    None = 0
    <Description("Family Data")> FD = 1
    <Description("Family Accounting")> FA = 2
    <Description("Agency Accounting")> AG = 3
    <Description("Attendance Tracker")> AT = 4
    <Description("Meal Tracker")> MT = 5
    <Description("Employee Data")> ED = 6
    <Description("Payroll")> PR = 7
    <Description("Expenses & Ledger")> EL = 8
    <Description("Activity Manager")> AM = 9
End Enum

Namespace Security

    ''' <remarks>Keep the tokens in the position they are unless handling a database
    ''' change as well.</remarks>
    <Serializable()> Public Enum ZalnevelAccountType

        ' yes, these are the same values as are stored in the Settings table
        ''' <summary><b>Do Not Remove or Change this Value.</b>  We use this number to check if someone is using a System Administrator account to login.</summary>
        SystemAdministrator = -1

        ''' <summary>
        ''' Zero is the default for an unset enum field, so an uninitialized ZalnevelAccountType
        ''' reads as System, not Normal.
        ''' </summary>
        System = 0
        Normal = 1
        Backdoor = 2

    End Enum

    ''' <summary>
    ''' These role numbers are separate from the ZalnevelAccountType members with the same names,
    ''' which are -1 and 2. &amp;H8A is 138 in decimal.
    ''' </summary>
    Public Enum ZalnevelBuiltInRole As Integer
        SystemAdministrator = &H8A
        Backdoor = &H3E7 ' 999
    End Enum

    ''' <summary>
    ''' Because it inherits ISerializable, an implementer must provide GetObjectData and a
    ''' deserialization constructor taking SerializationInfo and StreamingContext.
    ''' </summary>
    Public Interface IZalnevelIdentity
        Inherits IIdentity, System.Runtime.Serialization.ISerializable

        ReadOnly Property PersonId() As Integer

        ReadOnly Property ZalnevelUserId() As Int32

        ReadOnly Property Token() As IntPtr

        'this is the account that it servers - not necessarily the access or the account type
        ReadOnly Property AccountType() As ZalnevelAccountType

        'these fields are built-in, but not used by the code,
        'it's there for consumers of the library
        ReadOnly Property Initials() As String

        ReadOnly Property Identifier() As String

        ReadOnly Property UserGroupTId() As Integer

        ReadOnly Property PasswordLastChanged() As Date

    End Interface

End Namespace
