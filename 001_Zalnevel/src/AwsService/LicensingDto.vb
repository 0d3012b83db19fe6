Imports Newtonsoft.Json.Linq

' Request and response classes of the licensing web API. Dal serializes them to and from JSON
' with Newtonsoft.Json, so property names are the JSON names.

Namespace [select].aws.licensing.dto

    ''' <summary>
    ''' Carried by every StatusResponse. An error reported inside a 2xx answer arrives here, while a
    ''' non-2xx answer leaves Dal's whole Response at its default.
    ''' </summary>
    Public Class Status
        Public Property HasError As Boolean
        Public Property Message As String
    End Class

    ''' <summary>
    ''' Required because Checksum is a UInteger, which is not CLS-compliant; FileListResponse
    ''' carries the same attribute because it holds this type.
    ''' </summary>
    <CLSCompliant(False)>
    Public Class FileProperties
        Public Property FileName As String
        Public Property URI As String
        ''' <summary>
        ''' The same UInt32 type that ChecksumHelper.CalculateCrc32 returns, so a computed file
        ''' CRC-32 compares with it directly.
        ''' </summary>
        Public Property Checksum As UInteger
    End Class

    Public Class SecurityQuestion
        Public Property QuestionId As Integer
        Public Property QuestionText As String
    End Class

    ''' <summary>
    ''' The lower-case names are written to JSON exactly as spelled; when reading, Newtonsoft.Json
    ''' also matches names that differ only in case.
    ''' </summary>
    Public Class AnsweredQuestions
        Public Property answerId1 As Integer
        Public Property answerId2 As Integer
    End Class

    Public Class LicensingExtendedProperties
        ''' <summary>
        ''' Text here and in ConfigResponse, while RequestBase and ConfigRequest hold IKN as an
        ''' Integer.
        ''' </summary>
        Public Property IKN As String
    End Class

    ''' <summary>
    ''' The program licence as the API sends it; versions are dotted text.
    ''' </summary>
    Public Class ProgramLicense
        ''' <summary>
        ''' ObjectConverter.ToVersion parses this: "10.3" becomes a Version with Major 10 and Minor
        ''' 3, which is the one version RepairHelper repairs. Empty text becomes Nothing, and text
        ''' Version cannot parse throws.
        ''' </summary>
        Public Property DatabaseVersion As String
        Public Property ServerVersion As String
        Public Property DatabaseId As String
        Public Property InstallationId As String
        Public Property TokenLicense As String
        Public Property ClientAccessLicenses As Integer
        Public Property LicensingProblems As Boolean
        Public Property DatabaseServerVersionDescription As String
        Public Property DatabaseServerIsOurInstall As Boolean
        ''' <summary>
        ''' One flag for each of the nine module codes; ObjectConverter copies every one into the
        ''' client's ProgramLicense under the same name.
        ''' </summary>
        Public Property OrganizationLicensedForFD As Boolean
        Public Property OrganizationLicensedForFA As Boolean
        Public Property OrganizationLicensedForAG As Boolean
        Public Property OrganizationLicensedForMT As Boolean
        Public Property OrganizationLicensedForAT As Boolean
        Public Property OrganizationLicensedForED As Boolean
        Public Property OrganizationLicensedForPR As Boolean
        Public Property OrganizationLicensedForEL As Boolean
        Public Property OrganizationLicensedForAM As Boolean
    End Class

    ''' <summary>
    ''' A school's token choices, under the names of the client's MessageTypes.SchoolLicense.
    ''' </summary>
    Public Class SchoolLicense
        ''' <summary>
        ''' ObjectConverter fills this class through a JSON round trip of the client's
        ''' SchoolLicense. A property renamed on either side is skipped without error and keeps its
        ''' default.
        ''' </summary>
        Public Property SchoolID As Integer
        Public Property RegionName As String
        Public Property SchoolName As String
        Public Property LicenseType As Integer
        Public Property LockedLicenseType As Boolean
        ''' <summary>
        ''' Checked and Locked come as a pair for each of the nine module codes used in
        ''' ProgramLicense.
        ''' </summary>
        Public Property CheckedFD As Boolean
        Public Property LockedFD As Boolean
        Public Property CheckedFA As Boolean
        Public Property LockedFA As Boolean
        Public Property CheckedAG As Boolean
        Public Property LockedAG As Boolean
        Public Property CheckedMT As Boolean
        Public Property LockedMT As Boolean
        Public Property CheckedAT As Boolean
        Public Property LockedAT As Boolean
        Public Property CheckedED As Boolean
        Public Property LockedED As Boolean
        Public Property CheckedPR As Boolean
        Public Property LockedPR As Boolean
        Public Property CheckedEL As Boolean
        Public Property LockedEL As Boolean
        Public Property CheckedAM As Boolean
        Public Property LockedAM As Boolean
    End Class

    Public Class LoggedOnUser
        Public Property ZalnevelUserId As Integer
        Public Property PersonId As Integer
        Public Property FullName As String
        Public Property Identifier As String
        Public Property UserGroupTId As Integer
        ''' <summary>
        ''' Newtonsoft.Json writes a TimeSpan as text such as "01:30:00" and reads it back from that
        ''' form.
        ''' </summary>
        Public Property LoggedOn As TimeSpan
        Public Property LockedScreen As String
        Public Property LoggedOnUsername As String
        Public Property MachineName As String
        ''' <summary>
        ''' An address and a port joined by one colon. ObjectConverter builds an IPEndPoint only
        ''' when splitting on ':' gives exactly two parts that both parse, so IPv6 text, which has
        ''' several colons, gives no endpoint.
        ''' </summary>
        Public Property ClientEndPoint As String
        Public Property SchoolId As Integer
    End Class

End Namespace

Namespace [select].aws.licensing.dto.Request

    ''' <summary>
    ''' Every class deriving from this serializes IKN and TimeStamp together with its own
    ''' properties, including the ones it inherits.
    ''' </summary>
    Public MustInherit Class RequestBase
        Public Property IKN As Integer
        ''' <summary>
        ''' Newtonsoft.Json writes a UTC Date, such as Dal.GetTimeStamp returns, with a Z suffix.
        ''' </summary>
        Public Property TimeStamp As Date
    End Class

    ''' <summary>
    ''' Separate from RequestBase: its IKN is nullable, so a Nothing IKN is sent as JSON null, and
    ''' it adds Port.
    ''' </summary>
    Public Class ConfigRequest
        Public Property IKN As Integer?
        Public Property Port As Integer
        Public Property TimeStamp As Date
    End Class

    ''' <summary>
    ''' These six add no members, so their JSON bodies are identical, holding IKN and TimeStamp
    ''' only; nothing in the body tells one from another.
    ''' </summary>
    Public Class ConnectRequest : Inherits RequestBase
    End Class
    Public Class IknRequest : Inherits RequestBase
    End Class
    Public Class FileListRequest : Inherits RequestBase
    End Class
    Public Class LoggedOnUserListRequest : Inherits RequestBase
    End Class
    Public Class SchoolTokenRequest : Inherits RequestBase
    End Class
    Public Class ServerTimeRequest : Inherits RequestBase
    End Class

    ''' <summary>
    ''' Adds UserName to IKN and TimeStamp. The six classes below add nothing further, so they send
    ''' the same three fields.
    ''' </summary>
    Public Class UserNameRequest : Inherits RequestBase
        Public Property UserName As String
    End Class
    Public Class DeleteResetCodeRequest : Inherits UserNameRequest
    End Class
    Public Class ResetDestinationsRequest : Inherits UserNameRequest
    End Class
    Public Class ZalnevelUserIdRequest : Inherits UserNameRequest
    End Class
    Public Class ResetCodeRequest : Inherits UserNameRequest
    End Class
    Public Class SecurityQuestionListRequest : Inherits UserNameRequest
    End Class
    Public Class HasResetCodeRequest : Inherits UserNameRequest
    End Class

    Public Class LoginRequest : Inherits UserNameRequest
        Public Property Password As String
        Public Property MachineName As String
        Public Property MachineId As String
        Public Property LoggedOnUserName As String
    End Class

    ''' <summary>
    ''' Named UserId here, while other requests use ZalnevelUserId; the JSON name follows the
    ''' property.
    ''' </summary>
    Public Class LogoutRequest : Inherits RequestBase
        Public Property MachineId As String
        Public Property UserId As Integer
    End Class

    Public Class SchoolChangedRequest : Inherits RequestBase
        Public Property SchoolId As Integer
        Public Property MachineId As String
        Public Property IsDevice As Boolean
    End Class

    ''' <summary>
    ''' Its key numbers are text, unlike the Integer IKN it inherits.
    ''' </summary>
    Public Class LicenseInformationRequest : Inherits RequestBase
        Public Property InstallationKeyNumber As String
        Public Property TokenKeyNumber As String
        Public Property SchoolId As Integer
    End Class

    ''' <summary>
    ''' Holds Dto.SchoolLicense items, the type that
    ''' ObjectConverter.LicensingSchoolLicenseToDtoSchoolLicense returns; a Nothing list is written
    ''' as JSON null.
    ''' </summary>
    Public Class TokenUsageRequest : Inherits RequestBase
        Public Property SchoolLicenseList As List(Of SchoolLicense)
        Public Property SchoolId As Integer
    End Class

    Public Class ChangePasswordRequest : Inherits UserNameRequest
        Public Property MachineName As String
        Public Property NewPassword As String
        Public Property OldPassword As String
        Public Property OldPasswordHash As String
        Public Property NewPasswordSalt As String
        Public Property NewPasswordHash As String
        ''' <summary>
        ''' Sent beside the inherited UserName, so the body names the user both ways.
        ''' </summary>
        Public Property ZalnevelUserId As Integer
    End Class

    Public Class LastLoggedInSchoolNameRequest : Inherits RequestBase
        Public Property ZalnevelUserId As Integer
    End Class

    Public Class OptionsDefaultValueRequest : Inherits RequestBase
        Public Property Description As String
    End Class

    Public Class ResetPasswordUserIdRequest : Inherits RequestBase
        Public Property ZalnevelUserId As Integer
        Public Property MachineName As String
        Public Property Salt As String
        Public Property Hash As String
        Public Property CurrentPasswordSalt As String
    End Class

    Public Class ResetPasswordUserNameRequest : Inherits UserNameRequest
        Public Property MachineName As String
        Public Property Salt As String
        Public Property Hash As String
        Public Property CurrentPasswordSalt As String
    End Class

    ''' <summary>
    ''' Serializes every ResetPasswordUserNameRequest field, UserName included, plus the two
    ''' answers.
    ''' </summary>
    Public Class ResetPasswordSecurityQuestionsRequest : Inherits ResetPasswordUserNameRequest
        Public Property SecurityQuestionAnswer1 As String
        Public Property SecurityQuestionAnswer2 As String
    End Class

    Public Class SaveResetCodeRequest : Inherits RequestBase
        Public Property UserId As Integer
        Public Property Salt As String
        Public Property EncryptedPassword As String
        ''' <summary>
        ''' A second Date beside the inherited TimeStamp; each keeps its own Kind in the JSON text.
        ''' </summary>
        Public Property ServerTime As Date
    End Class

    Public Class UnlockUserRequest : Inherits RequestBase
        Public Property ZalnevelUserId As Integer
        Public Property MachineName As String
    End Class

    Public Class StatusUpdateRequest : Inherits RequestBase
        Public Property MachineId As String
        Public Property IsScreenLocked As Boolean
        Public Property UserId As Integer
    End Class

    Public Class UpdateSecurityQuestionsRequest : Inherits UserNameRequest
        Public Property MachineName As String
        Public Property Answer1 As String
        Public Property Answer2 As String
        Public Property PasswordHash As String
        Public Property QuestionId1 As Integer
        Public Property QuestionId2 As Integer
    End Class

End Namespace

Namespace [select].aws.licensing.dto.Response

    ''' <summary>
    ''' Not a StatusResponse: it reports its state through its own flags. OauthUrl, OauthClientId
    ''' and OauthSecret match the url, clientId and secret parameters of Cognito's constructor.
    ''' TimeDriftError is the server's report on the TimeStamp that was sent.
    ''' </summary>
    Public Class ConfigResponse
        Public Property IsValid As Boolean
        Public Property IsActive As Boolean
        Public Property IsUsingApi As Boolean
        Public Property TimeDriftError As Boolean
        Public Property IKN As String
        Public Property OauthUrl As String
        Public Property OauthClientId As String
        Public Property OauthSecret As String
    End Class

    ''' <summary>
    ''' MustInherit, so only the derived types are deserialized; each of them carries a Status
    ''' object in its JSON.
    ''' </summary>
    Public MustInherit Class StatusResponse
        Public Property Status As Status
    End Class

    Public Class ConnectResponse : Inherits StatusResponse
        Public Property ProgramLicense As ProgramLicense
        Public Property ServerBanner As String
    End Class

    ''' <summary>
    ''' ObjectConverter copies the identity fields into ZalnevelIdentityUserInfo; UserName, both
    ''' connection strings and UserAdminGroupTId are not part of that copy.
    ''' </summary>
    Public Class LoginResponse : Inherits StatusResponse
        Public Property UserName As String
        Public Property ConnectionString As String
        Public Property ConnectionStringForReporting As String
        Public Property UserAdminGroupTId As Integer
        Public Property ZalnevelUserId As Integer
        Public Property FirstName As String
        Public Property LastName As String
        Public Property MiddleInit As String
        Public Property NameLastFirst As String
        Public Property Initials As String
        Public Property PersonId As Integer
        Public Property Identifier As String
        Public Property UserGroupTId As Integer
        Public Property PasswordLastChanged As Date
    End Class

    Public Class LogoutResponse : Inherits StatusResponse
    End Class

    Public Class BooleanResponse : Inherits StatusResponse
        Public Property IsSuccess As Boolean
    End Class

    ''' <summary>
    ''' ObjectConverter casts LicenseType to ProgramType; the nine flags follow the module codes of
    ''' ProgramLicense.
    ''' </summary>
    Public Class SchoolChangedResponse : Inherits StatusResponse
        Public Property LicenseType As Integer
        Public Property LicensedForFD As Boolean
        Public Property LicensedForFA As Boolean
        Public Property LicensedForAG As Boolean
        Public Property LicensedForMT As Boolean
        Public Property LicensedForAT As Boolean
        Public Property LicensedForED As Boolean
        Public Property LicensedForPR As Boolean
        Public Property LicensedForEL As Boolean
        Public Property LicensedForAM As Boolean
    End Class

    ''' <summary>
    ''' Not a StatusResponse; any Status it has sits inside the nested SchoolToken.
    ''' </summary>
    Public Class LicenseInformationResponse
        Public Property ZalnevelLicense As ProgramLicense
        Public Property SchoolToken As SchoolChangedResponse
    End Class

    Public Class ChangePasswordResponse
        Public Property PasswordRequestSuccess As Boolean
    End Class

    Public Class ResetDestinationsResponse : Inherits StatusResponse
        ''' <summary>
        ''' Deserialized straight into the client's PasswordResetInfo type, so ObjectConverter only
        ''' copies the list.
        ''' </summary>
        Public Property ResetDestinations As List(Of PasswordResetInfo)
    End Class

    Public Class IknResponse
        Public Property LicensingExtendedProperties As LicensingExtendedProperties
    End Class

    Public Class LastLoggedInSchoolNameResponse : Inherits StatusResponse
        Public Property LastLoggedInSchoolName As String
    End Class

    ''' <summary>
    ''' Needed because its list holds FileProperties, which has a UInteger member.
    ''' </summary>
    <CLSCompliant(False)>
    Public Class FileListResponse
        Public Property Files As List(Of FileProperties)
    End Class

    Public Class LoggedOnUserListResponse : Inherits StatusResponse
        ''' <summary>
        ''' ObjectConverter.DtoLoggedOnUsersListToLicensingLoggedOnUserList converts this list and
        ''' parses each ClientEndPoint.
        ''' </summary>
        Public Property LoggedOnUsers As List(Of LoggedOnUser)
    End Class

    Public Class OptionsDefaultValueResponse
        Public Property Value As String
    End Class

    Public Class ZalnevelUserIdResponse
        Public Property ZalnevelUserId As Integer
    End Class

    Public Class ResetCodeResponse : Inherits StatusResponse
        Public Property Salt As String
        Public Property ResetCode As String
        ''' <summary>
        ''' Created is text, not a Date, so no date parsing happens when the answer is read.
        ''' </summary>
        Public Property Created As String
    End Class

    ''' <summary>
    ''' The list items stay JSON; the client reads each into its own types.
    ''' </summary>
    Public Class SchoolTokenResponse : Inherits StatusResponse
        Public Property ZalnevelLicense As ProgramLicense
        Public Property LicensedModules As List(Of JToken)
        Public Property SchoolTokenList As List(Of JToken)
    End Class

    Public Class SecurityQuestionListResponse
        ''' <summary>
        ''' Kept as JToken like the lists in SchoolTokenResponse; each item can be read with
        ''' JToken.ToObject.
        ''' </summary>
        Public Property SecurityQuestions As List(Of JToken)
        Public Property AnsweredQuestions As List(Of JToken)
    End Class

    Public Class ServerTimeResponse
        ''' <summary>
        ''' Under Newtonsoft.Json's default settings, a value ending in Z is read with Kind Utc.
        ''' </summary>
        Public Property ServerDateTime As Date
    End Class

    Public Class HasResetCodeResponse : Inherits StatusResponse
        Public Property HasResetCode As Boolean
    End Class

    Public Class UpdateSecurityQuestionsResponse
        Public Property Updated As Boolean
    End Class

End Namespace
