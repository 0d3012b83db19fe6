' Stand-in for the Zalnevel licensing server, a separate program of the product that cannot be had
' here. It refuses every licence: it grants no licence, no logon, no registration and nothing
' licensed. It answers the legacy client's TCP frames, the server search broadcast (UDP 2021) and,
' given an HTTP port, the licensing web API (refusing every request) with a sign-in token endpoint.
'
' Usage: LicensingServer.exe <127.x.x.x address> <tcp port> [<http port>]

Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Threading
Imports Zalnevel
Imports Zalnevel.MessageTypes

''' <summary>
''' Accepts loopback TCP connections in a loop and gives each one a background thread, next to a
''' background UDP responder and, for a non-zero HTTP port, the web API. Each connection reads
''' GatekeeperMessage frames until Read returns Nothing or throws. Connect gets a licence flagged
''' with licensing problems. Log-on requests get LoginFailed, notices get no reply, uploads in the
''' program folder are deleted, and anything else gets Error. Bad arguments give exit code 2.
''' </summary>
Module Program

    Private Const Banner As String = "Zalnevel licensing server stand-in(v10.3.0) - Version 10.3.0, refuses every licence"
    Private ReadOnly ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory

    Function Main(args As String()) As Integer
        Dim address As IPAddress = Nothing
        Dim tcpPort, httpPort As Integer
        If args.Length < 2 OrElse Not IPAddress.TryParse(args(0), address) OrElse Not IPAddress.IsLoopback(address) OrElse
           Not Integer.TryParse(args(1), tcpPort) OrElse (args.Length > 2 AndAlso Not Integer.TryParse(args(2), httpPort)) Then
            Console.Error.WriteLine("Usage: LicensingServer.exe <127.x.x.x address> <tcp port> [<http port>]")
            Return 2
        End If

        Dim tcp As New TcpListener(address, tcpPort)
        tcp.Start()
        Start(Sub() AnswerSearches(address, tcpPort))
        If httpPort > 0 Then WebApi.Start(address, httpPort)
        Console.WriteLine($"{Banner}: TCP {address}:{tcpPort}, UDP {address}:2021" & If(httpPort > 0, $", HTTP {address}:{httpPort}", ""))

        Do
            Dim client = tcp.AcceptTcpClient()
            Start(Sub() Serve(client))
        Loop
    End Function

    Private Sub Start(work As ThreadStart)
        Dim thread As New Thread(work) With {.IsBackground = True}
        thread.Start()
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim clientAddress = DirectCast(client.Client.RemoteEndPoint, IPEndPoint).Address.GetAddressBytes()
            Dim getEndPoint As GatekeeperMessage.GetEndPointCallback = Function() clientAddress
            Try
                Do
                    Dim request = GatekeeperMessage.Read(stream, getEndPoint)
                    If request Is Nothing Then Return
                    Dim reply = Answer(request, clientAddress)
                    If reply Is Nothing Then Continue Do
                    ' One write a frame: the client reads the header in one read.
                    Using buffer As New MemoryStream()
                        reply.Write(buffer)
                        stream.Write(buffer.ToArray(), 0, CInt(buffer.Length))
                    End Using
                Loop
            Catch ex As Exception
                Console.Error.WriteLine("Connection closed: " & ex.Message)
            End Try
        End Using
    End Sub

    Private Function Answer(request As GatekeeperMessage, clientAddress As Byte()) As GatekeeperMessage
        Select Case request.Type
            Case MessageType.Connect
                Dim response As New ConnectResponse(New ProgramLicense With {.LicensingProblems = True}, Nothing, clientAddress) With {.ServerBanner = Banner}
                Return New GatekeeperMessage(MessageType.Connect, Serialize(response))
            Case MessageType.LoginStepOne, MessageType.LoginStepTwo, MessageType.LoginAsDevice, MessageType.ReLoginStepOne, MessageType.ReLoginStepTwo
                Return New GatekeeperMessage(MessageType.LoginFailed, "Login refused: this licensing server grants no logon.")
            Case MessageType.Logout, MessageType.Kick, MessageType.InitializeBackupManager, MessageType.PingReply
                ' The client does not wait for an answer to these.
                Return Nothing
            Case MessageType.DatabaseBackupTransferUpload, MessageType.ClientUpdateFileUpload
                ' The uploaded file was read whole into this folder; it is not kept.
                Dim uploaded = request.Content
                If uploaded.StartsWith(ProgramFolder.TrimEnd("/"c, "\"c)) AndAlso File.Exists(uploaded) Then File.Delete(uploaded)
                Return New GatekeeperMessage(MessageType.Error, "Upload refused: this licensing server accepts no files.")
            Case Else
                Return New GatekeeperMessage(MessageType.Error, $"Refused: this licensing server grants nothing ({request.Type}).")
        End Select
    End Function

    Private Sub AnswerSearches(address As IPAddress, tcpPort As Integer)
        Using udp As New UdpClient(New IPEndPoint(address, 2021))
            Do
                Dim sender As New IPEndPoint(IPAddress.Any, 0)
                Dim request = udp.Receive(sender)
                If Encoding.ASCII.GetString(request) <> "Zalnevel" Then Continue Do
                Dim description As New BroadcastResponse With {
                    .BuildVersion = GetType(Program).Assembly.GetName().Version,
                    .BuildDate = File.GetLastWriteTime(GetType(Program).Assembly.Location),
                    .ListeningOn = New IPEndPoint(address, tcpPort),
                    .MachineName = Environment.MachineName,
                    .SQLServerVersion = String.Empty}
                Dim reply = Serialize(description)
                udp.Send(reply, reply.Length, sender)
            Loop
        End Using
    End Sub

    Private Function Serialize(value As Object) As Byte()
        Using buffer As New MemoryStream()
            Call New BinaryFormatter() With {.AssemblyFormat = FormatterAssemblyStyle.Simple}.Serialize(buffer, value)
            Return buffer.ToArray()
        End Using
    End Function

End Module
