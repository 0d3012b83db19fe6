Imports Zalnevel

' The host's part: create the licensing client from Zalnevel.exe.config, show the server and the
' licence state and, given a user name and password, log on.
Module Program

    Function Main(args As String()) As Integer
        Dim client As ILicensingClient
        Try
            Licensing.CreateClient()
            client = Licensing.GetClient()
        Catch ex As Exception
            Console.WriteLine("No licensing server reached: " & ex.Message)
            Return 1
        End Try

        Console.WriteLine("Server: " & client.ServerBanner)
        Dim licensed = client.IsRegistered AndAlso Not client.LicensingProblems AndAlso client.ClientAccessLicenseCount > 0
        Console.WriteLine($"Licence: {If(licensed, "licensed", "not licensed")} (registered: {client.IsRegistered}, " &
                          $"licensing problems: {client.LicensingProblems}, client access licences: {client.ClientAccessLicenseCount})")

        If args.Length >= 2 Then
            Try
                client.Logon(args(0), args(1))
                Console.WriteLine(If(client.IsLoggedOn, "Logon: accepted", "Logon: not logged on"))
            Catch ex As UnauthorizedAccessException
                Console.WriteLine("Logon refused: " & ex.Message)
            End Try
        End If

        client.Disconnect()
        Return 0
    End Function

End Module
