Imports System.Net
Imports Newtonsoft.Json
Imports Zalnevel.MessageTypes
Imports Zalnevel.Security
Imports Dto = Zalnevel.select.aws.licensing.dto

Namespace AwsService

    ''' <summary>
    ''' Turns the licensing web API's data classes into the client's MessageTypes and back.
    ''' </summary>
    <CLSCompliant(False)>
    Public Class ObjectConverter

        ''' <summary>
        ''' A Nothing response gives a default SchoolChangedResponse instead of throwing. CType to
        ''' an enum does not check the range, so an unknown LicenseType number passes through as
        ''' that number.
        ''' </summary>
        Public Function DtoSchoolChangedResponseToLicensingSchoolChangedResponse(response As Dto.Response.SchoolChangedResponse) As SchoolChangedResponse
            If response Is Nothing Then Return New SchoolChangedResponse()
            With response
                Return New SchoolChangedResponse(CType(.LicenseType, ProgramType), .LicensedForFD, .LicensedForFA, .LicensedForAG, .LicensedForMT,
                                                 .LicensedForAT, .LicensedForED, .LicensedForPR, .LicensedForEL, .LicensedForAM)
            End With
        End Function

        ''' <summary>
        ''' response must not be Nothing, because its members are read directly.
        ''' </summary>
        Public Function DtoLoginResponseToZalnevelIdentityUserInfo(response As Dto.Response.LoginResponse) As ZalnevelIdentityUserInfo
            Return New ZalnevelIdentityUserInfo With {
                .ZalneVelUserId = response.ZalnevelUserId,
                .FirstName = response.FirstName,
                .LastName = response.LastName,
                .MiddleInit = response.MiddleInit,
                .NameLastFirst = response.NameLastFirst,
                .Initials = response.Initials,
                .PersonId = response.PersonId,
                .Identifier = response.Identifier,
                .UserGroupTId = response.UserGroupTId,
                .PasswordLastChanged = response.PasswordLastChanged
            }
        End Function

        Public Function DtoProgramLicenseToLicensingProgramLicense(license As Dto.ProgramLicense) As ProgramLicense
            ' Throws on Nothing. Versions go through ToVersion, so text that cannot be parsed
            ' throws from here too.
            If license Is Nothing Then Throw New ArgumentNullException(NameOf(license))
            Return New ProgramLicense With {
                .DatabaseVersion = ToVersion(license.DatabaseVersion),
                .ServerVersion = ToVersion(license.ServerVersion),
                .DatabaseId = license.DatabaseId,
                .InstallationId = license.InstallationId,
                .TokenLicense = license.TokenLicense,
                .ClientAccessLicenses = license.ClientAccessLicenses,
                .LicensingProblems = license.LicensingProblems,
                .DatabaseServerVersionDescription = license.DatabaseServerVersionDescription,
                .DatabaseServerIsOurInstall = license.DatabaseServerIsOurInstall,
                .OrganizationLicensedForFD = license.OrganizationLicensedForFD,
                .OrganizationLicensedForFA = license.OrganizationLicensedForFA,
                .OrganizationLicensedForAG = license.OrganizationLicensedForAG,
                .OrganizationLicensedForMT = license.OrganizationLicensedForMT,
                .OrganizationLicensedForAT = license.OrganizationLicensedForAT,
                .OrganizationLicensedForED = license.OrganizationLicensedForED,
                .OrganizationLicensedForPR = license.OrganizationLicensedForPR,
                .OrganizationLicensedForEL = license.OrganizationLicensedForEL,
                .OrganizationLicensedForAM = license.OrganizationLicensedForAM
            }
        End Function

        ''' <summary>
        ''' A Nothing input serializes as "null" and comes back as Nothing.
        ''' </summary>
        Public Function LicensingSchoolLicenseToDtoSchoolLicense(schoolLicense As SchoolLicense) As Dto.SchoolLicense
            ' Both carry the same public names, so the JSON form of one is the other.
            Return JsonConvert.DeserializeObject(Of Dto.SchoolLicense)(JsonConvert.SerializeObject(schoolLicense))
        End Function

        Public Function DtoResetDestinationsResponseToListOfLicensingPasswordResetInfo(response As Dto.Response.ResetDestinationsResponse) As List(Of PasswordResetInfo)
            ' Returns a new list holding the same items; a Nothing ResetDestinations gives an
            ' empty list, while a Nothing response throws.
            Return New List(Of PasswordResetInfo)(If(response.ResetDestinations, New List(Of PasswordResetInfo)))
        End Function

        ''' <summary>
        ''' Builds an ArrayList of the client's LoggedOnUser, with one entry for each input user in
        ''' the same order; a Nothing list gives an empty ArrayList.
        ''' </summary>
        Public Function DtoLoggedOnUsersListToLicensingLoggedOnUserList(loggedOnUsers As List(Of Dto.LoggedOnUser)) As ArrayList
            Dim result As New ArrayList
            If loggedOnUsers Is Nothing Then Return result
            For Each user In loggedOnUsers
                Dim endPoint As IPEndPoint = Nothing
                Dim parts = If(user.ClientEndPoint, "").Split(":"c)
                Dim address As IPAddress = Nothing
                Dim port As Integer
                ' Example: the text of an IPv4 address, a colon and "51234" splits into two parts
                ' and gives an endpoint with port 51234. Missing, empty or malformed text leaves
                ' ClientEndPoint Nothing, but the user is still added.
                If parts.Length = 2 AndAlso IPAddress.TryParse(parts(0), address) AndAlso Integer.TryParse(parts(1), port) Then
                    endPoint = New IPEndPoint(address, port)
                End If
                result.Add(New LoggedOnUser With {
                    .ZalnevelUserId = user.ZalnevelUserId,
                    .PersonId = user.PersonId,
                    .FullName = user.FullName,
                    .Identifier = user.Identifier,
                    .UserGroupTId = user.UserGroupTId,
                    .LoggedOn = user.LoggedOn,
                    .LockedScreen = user.LockedScreen,
                    .LoggedOnUsername = user.LoggedOnUsername,
                    .MachineName = user.MachineName,
                    .ClientEndPoint = endPoint,
                    .SchoolId = user.SchoolId
                })
            Next
            Return result
        End Function

        ''' <summary>
        ''' "10.3" gives Version 10.3; Nothing or empty gives Nothing. Any other text that Version
        ''' cannot parse throws.
        ''' </summary>
        Private Shared Function ToVersion(text As String) As Version
            Return If(String.IsNullOrEmpty(text), Nothing, New Version(text))
        End Function

    End Class

End Namespace
