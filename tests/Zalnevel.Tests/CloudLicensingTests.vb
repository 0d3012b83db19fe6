Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Zalnevel
Imports Zalnevel.AwsService.Api
Imports Zalnevel.MessageTypes
Imports Dto = Zalnevel.select.aws.licensing.dto

''' <summary>
''' The cloud path: the configuration call and the API client, against the refusing stand-in, and
''' the Dal and configuration rules against a listener of the tests' own.
''' </summary>
<Collection("Licensing server")>
Public Class CloudLicensingTests

    ''' <summary>
    ''' The licensing client's log beside the test assembly; it is shared by every run, so each test
    ''' records its length first and reads only what was appended after that.
    ''' </summary>
    Private Shared ReadOnly LogFile As String = Path.Combine(My.Application.Info.DirectoryPath, "LogFiles", "LicensingClient.log")
    ''' <summary>
    ''' Key1 and Key2 hold the same text as the LicensingApiSignatureKey1 and
    ''' LicensingApiSignatureKey2 settings in CloudHost, so a test can recompute the signature the
    ''' client sends by keying HMAC-SHA256 with Key1 followed by Key2.
    ''' </summary>
    Private Shared ReadOnly Key1 As Byte() = Encoding.UTF8.GetBytes("first part")
    Private Shared ReadOnly Key2 As Byte() = Encoding.UTF8.GetBytes("second part")

    ''' <summary>
    ''' Builds a host folder whose appSettings point the legacy client at the fixture's TCP port,
    ''' set install key 12345678, redirect the API to apiUrl, turn logging on and give the signature
    ''' header with both key halves. Extra key and value pairs are appended after these, for example
    ''' "LicensingClientOverride", "api".
    ''' </summary>
    Private Shared Function CloudHost(apiUrl As String, ParamArray extra As String()) As String
        Return Isolated.HostFolder({"PCLSAddress", "127.0.0.1", "PCLSPort", CStr(LicensingServerFixture.TcpPort), "InstallKey", "12345678",
                                    "PCLSAddressApiOverride", apiUrl, "LicensingClientLog", "true",
                                    "LicensingApiSignatureHeader", "X-Content-Signature", "LicensingApiSignatureKey1", "first part",
                                    "LicensingApiSignatureKey2", "second part"}.Concat(extra).ToArray())
    End Function

    ''' <summary>
    ''' FileShare.ReadWrite lets the read open the log while another handle may still hold it for
    ''' writing. Seeking to the recorded length returns only newer text: with 4,000 bytes before a
    ''' run, reading starts at byte 4,000. FileMode.Open throws if the run wrote no log at all.
    ''' </summary>
    Private Shared Function LogSince(length As Long) As String
        Using stream As New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            stream.Position = length
            Return New StreamReader(stream).ReadToEnd()
        End Using
    End Function

    Private Shared Function LogLength() As Long
        ' Reports 0 before any log exists, so a later LogSince reads the whole file from its
        ' start.
        Return If(File.Exists(LogFile), New FileInfo(LogFile).Length, 0L)
    End Function

    <Fact>
    Public Sub RefusedConfigurationFallsBackToTheLegacyClient()
        Dim start = LogLength()
        ' The fixture's API URL refuses the configuration call. The body runs in a fresh domain,
        ' so the settings in this host folder are the ones read.
        Isolated.Run(CloudHost(LicensingServerFixture.ApiUrl), AddressOf FallsBackToLegacy)
        ' The refusal body is logged under the configuration call's tag, so the call was made and
        ' refused before the legacy fallback.
        Assert.Contains("[InitializeLicensingConfiguration] v1/licensingConfiguration, {""message"":""Refused", LogSince(start))
        ' The "api" override has no legacy fallback: without a configuration there is no Dal for the API client.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Isolated.Run(CloudHost(LicensingServerFixture.ApiUrl, "LicensingClientOverride", "api"), AddressOf CreateClientOnly))
        ' Failures cross the domain boundary as ex.ToString() text, so the check matches the inner
        ' exception's type and message inside the outer message.
        Assert.Contains("ArgumentException: lsDal", ex.Message)
    End Sub

    ''' <summary>
    ''' Shared so it can pass as a CrossAppDomainDelegate. Cloud hosting is detected from the
    ''' settings, yet after the refused configuration the client built is the legacy TCP client.
    ''' </summary>
    Private Shared Sub FallsBackToLegacy()
        Assert.True(Licensing.IsCloudHosted)
        Licensing.CreateClient()
        Assert.False(Licensing.IsUsingLicensingAPI)
        Using client = Licensing.GetClient()
            Assert.IsType(Of LicensingClient)(client)
            ' The banner identifies the fixture's TCP server, which shows the connection used
            ' PCLSAddress and PCLSPort.
            Assert.Contains("stand-in", client.ServerBanner)
        End Using
    End Sub

    <Fact>
    Public Sub LegacyOverrideMakesNoWebCall()
        ' Each listener in this class has its own port (5091 to 5094), so tests never share one.
        Using listener As New TestWebListener(5091)
            Isolated.Run(CloudHost(listener.Url, "LicensingClientOverride", "legacy"), AddressOf FallsBackToLegacy)
            ' Not even a token or configuration request arrives, so the legacy override skips
            ' every web call.
            Assert.Empty(listener.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub ApiClientJobsAreRefused()
        Dim start = LogLength()
        ' No override is given; the body builds the API client by hand, so each job below runs
        ' against the refusing fixture.
        Isolated.Run(CloudHost(LicensingServerFixture.ApiUrl), AddressOf ApiJobsRefused)
        Dim log = LogSince(start)
        Assert.Contains("[Connect] v1/connect {""message"":""Refused", log)
        ' Every job in ApiJobsRefused must have logged its v1 path in parentheses. This shows each
        ' default result there follows a refused call to that path.
        For Each endpoint In {"resetPasswordUserName", "resetPasswordSecurityQuestions", "resetCode", "deleteResetCode", "saveResetCode",
                              "hasResetCode", "resetDestinations", "securityQuestionsAndAnswerIds", "serverTime", "zalnevelUserId",
                              "schoolChanged", "updateLicenseInformation", "updateTokenUsage", "fileList", "loggedOnUsers",
                              "optionsDefaultSetting", "installationKeyNumber", "lastLoggedInSchoolName", "schoolTokenInformation",
                              "unlockUser", "logout"}
            Assert.Contains($"(v1/{endpoint})", log)
        Next
    End Sub

    Private Shared Sub ApiJobsRefused()
        ' The Dal is assembled by hand from the fixture's base URL, a signature made from the
        ' header name and both key halves, and a Cognito client for the fixture's token endpoint
        ' with client id, secret and scope.
        Dim dal As New Dal(LicensingServerFixture.ApiUrl, New ContentSignature("X-Content-Signature", Key1, Key2),
                           New Cognito(LicensingServerFixture.ApiUrl & "/oauth2/token", "client", "secret", "licensing/api_access"), Nothing)
        Licensing.CreateClientApi(dal, 12345678, LicensingServerFixture.TcpPort, True)
        Using client = Licensing.GetClient()
            Assert.IsType(Of LicensingClientApi)(client)
            ' Construction succeeds although v1/connect is refused; the client only reports that
            ' it is not connected.
            Assert.False(client.IsConnected)
            ' Logon and ReLogin throw when unconnected, whereas the jobs below return a neutral
            ' value.
            Assert.Equal("Licensing API: not configured and connected", Assert.Throws(Of ApplicationException)(Sub() client.Logon("alice", "secret")).Message)
            Assert.Throws(Of ApplicationException)(Function() client.ReLogin("alice", "secret"))

            ' Refused jobs give defaults: False, empty lists, three empty strings for the reset
            ' code, New Date() for the server time, 0 for the user id, and Nothing or "" for
            ' lookups.
            Assert.False(client.ResetPassword("alice"))
            Assert.False(client.ResetPassword("alice", "blue", "paris"))
            Assert.Equal(New ArrayList From {"", "", ""}, client.GetResetCode("alice"))
            Assert.False(client.DeleteResetCode("alice"))
            Assert.False(client.SaveResetCode(7, "salt", "code", Date.Now))
            Assert.False(client.HasResetCode("alice"))
            Assert.Empty(client.GetDestinations("alice"))
            Dim questions = client.GetSecurityQuestionListAndAnsweredQuestions("alice")
            Assert.Empty(questions.SecurityQuestions)
            Assert.Empty(questions.AnsweredQuestions)
            Assert.Equal(New Date(), client.GetServerTime())
            Assert.Equal(0, client.GetZalnevelUserId("alice"))
            client.ChangeSchool(5)
            ' A refused ChangeSchool leaves SchoolID at -1.
            Assert.Equal(-1, client.SchoolID)
            client.UpdateLicenseInformation("12345678", "token")
            client.UpdateTokenUsage(New ArrayList From {New SchoolLicense(5, "North", "Main Street")})
            Assert.False(client.LicensedForFamilyData)
            Assert.Empty(client.GetListOfClientFilesThatNeedUpdating())
            Assert.Empty(client.GetLoggedOnUserList())
            Assert.Null(client.GetOptionsDefaultValueByDescription("Backup folder"))
            Assert.Null(client.GetIKN())
            Assert.Equal("", client.GetLastLoggedInSchoolName(7))
            Assert.Empty(client.GetSchoolTokenInformation())
            Assert.False(client.UnlockUser(7))
            ' StatusUpdate still answers True while nothing is connected.
            Assert.True(client.StatusUpdate(False))
            client.Logout()
            Assert.False(client.IsLoggedOn)

            ' These three throw NotImplementedException on the API client. The legacy client
            ' instead passes them to its server and is refused.
            Assert.Throws(Of NotImplementedException)(Sub() client.RegisterZalnevel("secret"))
            Assert.Throws(Of NotImplementedException)(Function() client.BackupDatabase())
            Assert.Throws(Of NotImplementedException)(Sub() client.KickUser("127.0.0.1:4000", "bye"))
        End Using
    End Sub

    <Fact>
    Public Sub ApiClientRefusesBadArgumentsBeforeAnyCall()
        Using listener As New TestWebListener(5092)
            Dim signature As New ContentSignature("X-Content-Signature", Key1, Key2)
            Dim cognito As New Cognito(listener.Url & "/oauth2/token", "client", "secret", "scope")
            ' 1234567 has seven digits and 100000000 has nine. Both sit outside the eight-digit
            ' IKNs such as 12345678 that are accepted elsewhere.
            Assert.Throws(Of ArgumentException)(Function() New LicensingClientApi(New Dal(listener.Url, signature, cognito, Nothing), 1234567, 3050, False))
            Assert.Throws(Of ArgumentException)(Function() New LicensingClientApi(New Dal(listener.Url, signature, cognito, Nothing), 100000000, 3050, False))
            ' The same valid IKN with the signature missing, then with the Cognito client missing.
            Assert.Throws(Of ArgumentException)(Function() New LicensingClientApi(New Dal(listener.Url, Nothing, cognito, Nothing), 12345678, 3050, False))
            Assert.Throws(Of ArgumentException)(Function() New LicensingClientApi(New Dal(listener.Url, signature, Nothing, Nothing), 12345678, 3050, False))
            Assert.Empty(listener.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub DalSignsSendsTheTokenOnceAndReturnsRefusals()
        Using listener As New TestWebListener(5093)
            ' Replies are keyed by path without a leading slash. The token reply hands out
            ' token-1, valid for 3600 seconds.
            listener.Replies("oauth2/token") = Tuple.Create(200, "{""access_token"":""token-1"",""expires_in"":3600}")
            listener.Replies("v1/serverTime") = Tuple.Create(200, "{""ServerDateTime"":""2026-12-15T10:00:00""}")
            ' A non-2xx reply with a JSON body, to show how the Dal treats refusals.
            listener.Replies("v1/hasResetCode") = Tuple.Create(409, "{""message"":""conflict""}")
            ' The base URL ends in a slash, yet requests still arrive at the bare paths asserted
            ' below.
            Dim dal As New Dal(listener.Url & "/", New ContentSignature("X-Content-Signature", Key1, Key2), New Cognito(listener.Url & "/oauth2/token", "client", "secret", "scope"), Nothing)

            Dim time = dal.PostSyncT(Of Dto.Response.ServerTimeResponse)("v1/serverTime", New Dto.Request.ServerTimeRequest With {.IKN = 12345678, .TimeStamp = dal.GetTimeStamp()})
            Assert.Equal(200, time.HTTPStatus)
            Assert.Equal(New Date(2026, 12, 15, 10, 0, 0), time.Response.ServerDateTime)
            ' A successful call leaves RawErrorContent as Nothing.
            Assert.Null(dal.RawErrorContent)

            Dim refused = dal.PostSyncT(Of Dto.Response.HasResetCodeResponse)("v1/hasResetCode", New Dto.Request.HasResetCodeRequest With {.IKN = 12345678, .UserName = "alice"})
            Assert.Equal(409, refused.HTTPStatus)
            Assert.Null(refused.Response)
            ' On 409 the typed Response is Nothing and the raw body is kept in RawErrorContent.
            Assert.Equal("{""message"":""conflict""}", dal.RawErrorContent)

            Dim requests = listener.Requests.ToArray()
            ' Exactly one token request precedes both API calls, so the token from the first call
            ' is reused for the second.
            Assert.Equal({"oauth2/token", "v1/serverTime", "v1/hasResetCode"}, requests.Select(Function(r) r.Path))
            ' Client credentials go as HTTP Basic: the Base64 of "client:secret".
            Assert.Equal("Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("client:secret")), requests(0).Headers("Authorization"))
            Assert.Contains("grant_type=client_credentials", requests(0).Body)
            ' For each API request, though not the token request, the Bearer token and the Base64
            ' HMAC-SHA256 of the exact UTF-8 body must both match.
            Using hmac As New HMACSHA256(Key1.Concat(Key2).ToArray())
                For Each request In requests.Skip(1)
                    Assert.Equal("Bearer token-1", request.Headers("Authorization"))
                    Assert.Equal(Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(request.Body))), request.Headers("X-Content-Signature"))
                Next
            End Using
            ' The IKN is sent in the JSON body and parses as the integer 12345678.
            Assert.Equal(12345678, JObject.Parse(requests(1).Body).Value(Of Integer)("IKN"))
        End Using
    End Sub

    <Fact>
    Public Sub InvalidConfigurationRepliesAreRefused()
        Using listener As New TestWebListener(5094)
            ' This reply passes every check; each case below breaks exactly one field of a fresh
            ' copy.
            Dim valid = New JObject From {{"IsValid", True}, {"IsActive", True}, {"IsUsingApi", True}, {"TimeDriftError", False}, {"IKN", "12345678"},
                                          {"OauthUrl", listener.Url & "/oauth2/token"}, {"OauthClientId", "client"}, {"OauthSecret", "secret"}}
            ' Each key maps to the text expected after "Licensing API: " when only that field is
            ' wrong.
            Dim cases = New Dictionary(Of String, String) From {
                {"IsValid", "There is an IKN and Port mismatch in Cloud Hosting settings."},
                {"IsActive", "This center is not active in Cloud Hosting settings."},
                {"TimeDriftError", "Licensing Server reported a Time Drift Error."},
                {"IKN", "Licensing Server returned invalid IKN for Port: 3050"},
                {"OauthSecret", "Licensing Server returned invalid or empty OAuth2 values."}}
            For Each faulty In cases
                Dim reply = DirectCast(valid.DeepClone(), JObject)
                ' "IKN" becomes "1234", "OauthSecret" becomes empty, and each Boolean is inverted,
                ' so IsValid and IsActive turn False and TimeDriftError turns True. CType gives
                ' the nested If a common JToken type.
                reply(faulty.Key) = If(faulty.Key = "IKN", "1234", If(faulty.Key = "OauthSecret", "", CType(Not reply.Value(Of Boolean)(faulty.Key), JToken)))
                listener.Replies("v1/licensingConfiguration") = Tuple.Create(200, reply.ToString())
                ' The configuration is read anew in a fresh domain on each pass, so it picks up
                ' this case's reply.
                Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Isolated.Run(CloudHost(listener.Url), AddressOf CreateClientOnly))
                Assert.Contains("ApplicationException: Licensing API: " & faulty.Value, ex.Message)
            Next

            ' The request carries the IKN, the port and a signed time stamp.
            Dim request = listener.Requests.First(Function(r) r.Path = "v1/licensingConfiguration")
            Dim body = JObject.Parse(request.Body)
            Assert.Equal(12345678, body.Value(Of Integer)("IKN"))
            Assert.Equal(LicensingServerFixture.TcpPort, body.Value(Of Integer)("Port"))
            ' TimeStamp must lie within five minutes of the current UTC time.
            Assert.True(Math.Abs((body.Value(Of Date)("TimeStamp") - Date.UtcNow).TotalMinutes) < 5)
            Assert.NotNull(request.Headers("X-Content-Signature"))
        End Using
    End Sub

    Private Shared Sub CreateClientOnly()
        ' Only builds the client, so a configuration failure surfaces as the exception text caught
        ' by Isolated.Run's caller.
        Licensing.CreateClient()
    End Sub

End Class
