''' <summary>
''' Shared networking values: a 4096 buffer size, the server and broadcast ports, 5000 send and
''' receive timeouts, a zero "infinity" timeout, and a 1000 sleep.
''' </summary>
Friend Class Constants

#Region " Networking Constants "
    Friend Const BufferSize As Integer = 4096
    Friend Const ServerListeningPort As Integer = 2020
    Friend Const BroadcastListeningPort As Integer = 2021
    Friend Const NetworkSendTimeout As Integer = 5000
    Friend Const NetworkReceiveTimeout As Integer = 5000
    Friend Const NetworkTimeoutInfinity As Integer = 0
    Friend Const NetworkWaitForResponseSleep As Integer = 1000
#End Region
End Class
