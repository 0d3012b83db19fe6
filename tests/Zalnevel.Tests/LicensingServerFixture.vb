Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Starts the licensing server stand-in (stubs/LicensingServer) on 127.0.0.1 for the tests that
''' talk to it, and stops it afterwards.
''' </summary>
Public NotInheritable Class LicensingServerFixture
    Implements IDisposable

    ''' <summary>
    ''' Port on which the licensing server is told to listen for TCP; the constructor polls this
    ''' same port to tell when the server has come up.
    ''' </summary>
    Public Const TcpPort As Integer = 3050
    Public Const HttpPort As Integer = 5081
    ''' <summary>
    ''' Built from HttpPort and ends without a trailing slash; it is a Shared ReadOnly field rather
    ''' than a Const because an interpolated string is not a constant expression.
    ''' </summary>
    Public Shared ReadOnly ApiUrl As String = $"http://127.0.0.1:{HttpPort}"

    Private ReadOnly _server As Process

    Public Sub New()
        ' tests/Zalnevel.Tests/bin/Debug/net48 -> stubs/LicensingServer/bin/Debug/net48
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/LicensingServer/bin/Debug/net48/LicensingServer.exe"))
        ' The server runs under mono with the address and both ports as arguments; the quotes keep
        ' an executable path that contains spaces as one argument.
        _server = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" 127.0.0.1 {TcpPort} {HttpPort}") With {.UseShellExecute = False})
        ' Up to 100 tries with a 100 ms pause after each refused connection give the server
        ' roughly ten seconds to start listening.
        For attempt = 1 To 100
            Try
                Using probe As New TcpClient("127.0.0.1", TcpPort)
                    ' The first connection that succeeds ends the wait, and the Using block closes
                    ' the probe at once.
                    Return
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New InvalidOperationException("The licensing server stand-in did not start.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill throws on a process that has already ended, so HasExited guards it; the Process
        ' object is disposed either way.
        If Not _server.HasExited Then _server.Kill()
        _server.Dispose()
    End Sub

End Class

''' <summary>
''' Every test class marked with the "Licensing server" collection shares one fixture, so the server
''' starts once before the first of these tests and is disposed after the last.
''' </summary>
<CollectionDefinition("Licensing server")>
Public Class LicensingServerCollection
    Implements ICollectionFixture(Of LicensingServerFixture)
End Class
