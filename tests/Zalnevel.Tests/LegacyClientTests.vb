Imports System.Net
Imports Zalnevel
Imports Zalnevel.MessageTypes

''' <summary>
''' The legacy client's jobs, from Licensing.CreateClient(), against the refusing stand-in.
''' </summary>
<Collection("Licensing server")>
Public Class LegacyClientTests

    ''' <summary>
    ''' Settings for the legacy client only: the fixture's address and TCP port,
    ''' IsPortNumberCustomLocal set, and any extra pairs appended.
    ''' </summary>
    Private Shared Function LegacyHost(ParamArray extra As String()) As String
        Return Isolated.HostFolder({"PCLSAddress", "127.0.0.1", "PCLSPort", CStr(LicensingServerFixture.TcpPort), "IsPortNumberCustomLocal", "true"}.Concat(extra).ToArray())
    End Function

    ''' <summary>
    ''' Both calls run inside the isolated domain, so CreateClient reads that domain's host folder
    ''' settings.
    ''' </summary>
    Private Shared Function NewClient() As ILicensingClient
        Licensing.CreateClient()
        Return Licensing.GetClient()
    End Function

    ''' <summary>
    ''' The server's refusals come back as ApplicationException. StartsWith leaves room for any
    ''' detail after the fixed prefix.
    ''' </summary>
    Private Shared Sub Refused(job As Action)
        Dim ex = Assert.Throws(Of ApplicationException)(job)
        Assert.StartsWith("Refused: this licensing server grants nothing", ex.Message)
    End Sub

    <Fact>
    Public Sub ClientFromSettingsConnectsAndIsNotLicensed()
        Isolated.Run(LegacyHost(), AddressOf ConnectsNotLicensed)
    End Sub

    Private Shared Sub ConnectsNotLicensed()
        Using client = NewClient()
            Assert.IsType(Of LicensingClient)(client)
            Assert.True(client.IsConnected)
            Assert.Contains("stand-in", client.ServerBanner)
            ' The fixture reports version 10.3.0 and no licence, so licensing problems show and
            ' registration is forced.
            Assert.Equal(New Version(10, 3, 0), client.ServerVersion)
            Assert.True(client.LicensingProblems)
            Assert.False(client.IsRegistered)
            Assert.True(client.RegistrationForced)
            Assert.False(client.LicensedForFamilyData)
            Assert.False(client.OrganizationLicensedForPayroll)
            Assert.Equal(0, client.ClientAccessLicenseCount)
            ' The local end point is loopback, since the client connected to 127.0.0.1.
            Assert.Equal(New Byte() {127, 0, 0, 1}, client.LocalEndPointAddress)
            client.Disconnect()
            Assert.False(client.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub ServerClosingTheConnectionEndsTheWait()
        ' Port 0 takes a free port. The peer reads up to 32 bytes and closes without answering.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim server = Task.Run(Sub()
                                  Using peer = listener.AcceptTcpClient()
                                      peer.GetStream().Read(New Byte(31) {}, 0, 32)
                                  End Using
                              End Sub)
        Try
            Dim host = Isolated.HostFolder("PCLSAddress", "127.0.0.1", "PCLSPort", CStr(DirectCast(listener.LocalEndpoint, IPEndPoint).Port), "IsPortNumberCustomLocal", "true")
            ' Client creation must end in "Not connected" once the peer closes, rather than
            ' waiting on.
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Isolated.Run(host, AddressOf CreateClientOnly))
            Assert.Contains("InvalidOperationException: Not connected", ex.Message)
        Finally
            ' Stopping in Finally frees the port even when an assertion fails.
            listener.Stop()
        End Try
    End Sub

    Private Shared Sub CreateClientOnly()
        Licensing.CreateClient()
    End Sub

    <Fact>
    Public Sub LegacyOverrideAndExplicitServer()
        ' The settings give only port 4000 and the legacy override; the body passes the address
        ' and port explicitly.
        Isolated.Run(Isolated.HostFolder("PCLSPort", "4000", "LicensingClientOverride", "legacy"), AddressOf ExplicitServer)
    End Sub

    Private Shared Sub ExplicitServer()
        Assert.True(Licensing.IsCloudHosted)
        ' The explicit arguments win over the configured port 4000, as the ServerPort check shows.
        Licensing.CreateClient("127.0.0.1", LicensingServerFixture.TcpPort)
        Using client = Licensing.GetClient()
            Assert.True(client.IsConnected)
            Assert.Equal(LicensingServerFixture.TcpPort, client.ServerPort)
        End Using
    End Sub

    <Fact>
    Public Sub LogonIsRefused()
        Isolated.Run(LegacyHost(), AddressOf LogonRefused)
    End Sub

    Private Shared Sub LogonRefused()
        Using client = NewClient()
            ' Logon refusals use UnauthorizedAccessException, unlike the ApplicationException of
            ' other refused jobs.
            Dim ex = Assert.Throws(Of UnauthorizedAccessException)(Sub() client.Logon("alice", "secret"))
            Assert.Equal("Login refused: this licensing server grants no logon.", ex.Message)
            Assert.False(client.IsLoggedOn)

            ' ReLogin reports the same refusal through its result instead of throwing.
            Dim relogin = client.ReLogin("alice", "secret")
            Assert.False(relogin.IsSuccessful)
            Assert.Equal(ex.Message, relogin.ErrorMessage)

            Assert.Throws(Of UnauthorizedAccessException)(Sub() client.LogonAsDevice("device-1", "front desk"))
            Assert.False(client.IsLoggedOn)
            client.Logout()

            ' Arguments are checked before anything is sent.
            Assert.Throws(Of ArgumentNullException)(Sub() client.Logon("", "secret"))
            Assert.Throws(Of ArgumentNullException)(Function() client.ReLogin("alice", ""))
            Assert.Throws(Of ArgumentNullException)(Sub() client.LogonAsDevice(Nothing, "front desk"))
            ' Neither refusals nor argument errors drop the connection.
            Assert.True(client.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub PasswordAndAccountRecoveryAreRefused()
        Isolated.Run(LegacyHost(), AddressOf RecoveryRefused)
    End Sub

    Private Shared Sub RecoveryRefused()
        Using client = NewClient()
            Refused(Sub() client.ResetPassword("alice"))
            Refused(Sub() client.ResetPassword("alice", "blue", "paris"))
            Refused(Sub() client.GetResetCode("alice"))
            Refused(Sub() client.DeleteResetCode("alice"))
            Refused(Sub() client.SaveResetCode(7, "salt", "code", Date.Now))
            Refused(Sub() client.HasResetCode("alice"))
            Refused(Sub() client.GetDestinations("alice"))
            Refused(Sub() client.GetSecurityQuestionListAndAnsweredQuestions("alice"))
            Refused(Sub() client.GetServerTime())
            Refused(Sub() client.GetZalnevelUserId("alice"))
            Refused(Sub() client.UnlockUser(7))
            ' Not logged on: nothing is sent.
            Assert.False(client.UpdateSecurityQuestionsAndAnswers("secret", 1, "blue", 2, "paris"))
            Assert.Equal("Not authenticated", Assert.Throws(Of InvalidOperationException)(Function() client.ChangePassword("old", "new")).Message)
            ' Resetting by id reads the user from the database, which needs a logon first.
            Assert.Throws(Of ArgumentNullException)(Function() client.ResetPassword(7))
            ' A date three days back is rejected as out of range before any refusal.
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() client.SaveResetCode(7, "salt", "code", Date.Now.AddDays(-3)))
        End Using
    End Sub

    <Fact>
    Public Sub LicenceRegistrationAndTokensAreRefused()
        Isolated.Run(LegacyHost(), AddressOf LicenceRefused)
    End Sub

    Private Shared Sub LicenceRefused()
        Using client = NewClient()
            Refused(Sub() client.RegisterZalnevel("secret"))
            ' An empty registration key is rejected locally with ArgumentNullException.
            Assert.Throws(Of ArgumentNullException)(Sub() client.RegisterZalnevel(""))
            Refused(Sub() client.UpdateLicenseInformation("12345678", "token"))
            Refused(Sub() client.UpdateTokenUsage(New ArrayList()))
            Refused(Sub() client.ChangeSchool(5))
            ' Changing to school -1 is not refused and leaves SchoolID at -1.
            client.ChangeSchool(-1)
            Assert.Equal(-1, client.SchoolID)
            Refused(Sub() client.GetSchoolTokenInformation())
            Refused(Sub() client.GetRegistrationCodeNumber())
            Refused(Sub() client.GetIKN())
            ' The purchased token count answers 0 rather than being refused.
            Assert.Equal(0US, client.GetPurchasedTokenCount(ProgramType.Full, ModuleTokenType.FD))
            Assert.False(client.IsRegistered)
        End Using
    End Sub

    <Fact>
    Public Sub ServerLookupsAndAdministrationAreRefused()
        Isolated.Run(LegacyHost(), AddressOf LookupsRefused)
    End Sub

    Private Shared Sub LookupsRefused()
        Using client = NewClient()
            Refused(Sub() client.GetOptionsDefaultValueByDescription("Backup folder"))
            Refused(Sub() client.GetLastLoggedInSchoolName(7))
            Refused(Sub() client.GetLoggedOnUserList())
            ' KickUser raises nothing here, unlike the API client's NotImplementedException.
            client.KickUser("127.0.0.1:4000", "Closing for the night")
            Assert.True(client.StatusUpdate(False))
            ' School id 0 is rejected as out of range, not by the server.
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() client.GetLastLoggedInSchoolName(0))
            Assert.True(client.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseBackupRestoreAndRepairAreRefused()
        Isolated.Run(LegacyHost(), AddressOf BackupRefused)
    End Sub

    Private Shared Sub BackupRefused()
        Using client = NewClient()
            ' A real file, so the upload reaches the server's refusal, whose message differs from
            ' the shared prefix.
            Dim backup = Path.Combine(My.Application.Info.DirectoryPath, "test-backup.pcd")
            File.WriteAllText(backup, "backup body")
            Refused(Sub() client.BackupDatabase())
            Refused(Sub() client.GetBackupFileList())
            Refused(Sub() client.DownloadDatabaseBackupFile("nightly.pcd", Isolated.NewFolder()))
            Assert.Equal("Upload refused: this licensing server accepts no files.", Assert.Throws(Of ApplicationException)(Sub() client.UploadDatabaseBackupFile(backup)).Message)
            Refused(Sub() client.RestoreDatabase("nightly.pcd"))
            ' InitializeBackupManager is not refused, while RunRepair is.
            client.InitializeBackupManager()
            Refused(Sub() client.RunRepair())
            Assert.True(client.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub ClientUpdateFromTheServerIsRefused()
        Isolated.Run(LegacyHost(), AddressOf UpdateRefused)
    End Sub

    Private Shared Sub UpdateRefused()
        Using client = NewClient()
            Dim update = Path.Combine(My.Application.Info.DirectoryPath, "test-update.zip")
            File.WriteAllText(update, "update body")
            ' ServerHasUpdates answers False rather than throwing.
            Assert.False(client.ServerHasUpdates(True))
            Refused(Sub() client.GetListOfClientFiles())
            Refused(Sub() client.GetListOfClientFilesThatNeedUpdating())
            Refused(Sub() client.DownloadServerBasedClientInstallFile("ClientInstall\Zalnevel.UI.dll.zip"))
            Assert.Throws(Of ApplicationException)(Sub() client.UploadClientUpdate(update))
            ' A missing file fails with FileNotFoundException instead of reaching the server.
            Assert.Throws(Of FileNotFoundException)(Sub() client.UploadClientUpdate(update & ".missing"))
            Refused(Sub() client.NotifyServerUpdateUploadComplete())
            Assert.True(client.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub SearchListsTheStandInOnly()
        Dim found = Licensing.SearchForLicensingServers(IPAddress.Loopback, 1500)
        Dim server = DirectCast(Assert.Single(found), BroadcastResponse)
        Assert.Equal(New IPEndPoint(IPAddress.Loopback, LicensingServerFixture.TcpPort), server.ListeningOn)
        Assert.Equal(Environment.MachineName, server.MachineName)
        Assert.Empty(Licensing.SearchForLicensingServers(IPAddress.Parse("127.0.0.2"), 500))
    End Sub

End Class
