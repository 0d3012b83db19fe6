''' <summary>
''' Holds fixed networking values: a buffer size, server and broadcast ports, send and receive
''' timeouts, a zero infinite timeout and a response-wait sleep.
''' </summary>
Public Class LicensingConstants
    Public Const BufferSize As Integer = 4096

    Public Const ServerListeningPort As Integer = 2020

    Public Const BroadcastListeningPort As Integer = 2021

    Public Const NetworkSendTimeout As Integer = 5000

    Public Const NetworkReceiveTimeout As Integer = 5000

    Public Const NetworkTimeoutInfinity As Integer = 0

    Public Const NetworkWaitForResponseSleep As Integer = 1000
End Class
