Option Strict On
Option Explicit On

Imports Zalnevel.LicensingDataTypes
Imports Zalnevel.MessageTypes
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Threading

Public Class LicensingServersSearcher

#Region " Private Members "

    ' Cache the unique instance of the list of found servers
    Private Shared ReadOnly FoundServerList As New ArrayList()

#End Region

#Region " Functions "

    ''' <summary>
    ''' <para>Searches for the licensing servers within a specified broadcast address and waits for a specified interval in miliseconds.</para>
    ''' <para>Returns an <see cref="ArrayList" /> of found <see cref="BroadcastResponse" /> objects.</para>
    ''' </summary>
    ''' <param name="broadcastAddress">The broadcast address.</param>
    ''' <param name="millisecondsTimeout">The millisecond timeout interval. Set to -1 to wait indefinitely for a server response.</param>
    ''' <returns>An <see cref="ArrayList" /> of found servers for the given broadcast address.</returns>
    Public Overloads Shared Function SearchForLicensingServers(ByVal broadcastAddress As IPAddress, ByVal millisecondsTimeout As Integer) As ArrayList
        ' Clear the found licensing server list
        FoundServerList.Clear()

        ' SERVER FINDER
        Dim listeningThread As Thread = Nothing
        Try
            ' Initialize broadcast sender port and listener
            Using broadcastSenderPort As New UdpClient()
                ' Allow the message to broadcast
                broadcastSenderPort.EnableBroadcast = True

                ' Server Finder Request Message
                Dim msgSend As Byte() = Encoding.ASCII.GetBytes("Zalnevel")

                ' Initialize the server finder information
                Dim serverFinderInfo As New ServerFinderInformation() With {.BroadcastClient = broadcastSenderPort, .BroadcastEndPoint = New IPEndPoint(broadcastAddress, Constants.BroadcastListeningPort)}

                ' Broadcast the server finder message
                serverFinderInfo.BroadcastClient.Send(msgSend, msgSend.Length, serverFinderInfo.BroadcastEndPoint)

                ' Start the broadcast listener thread
                listeningThread = New Thread(New ParameterizedThreadStart(AddressOf SearchForLicensingServersResponse))
                With listeningThread
                    .Name = "LicensingClient.SearchForLicensingServers"
                    .IsBackground = True
                    .Start(serverFinderInfo)
                End With

                ' Wait for licensing server responses
                listeningThread.Join(millisecondsTimeout)
            End Using
        Finally
            ' Kill the broadcast listener once the wait limit is reached
            Try
                If (listeningThread IsNot Nothing) AndAlso Not (listeningThread.Join(1000)) Then
                    listeningThread.Abort()
                End If
            Catch
            End Try
        End Try

        ' Return the found servers list
        Return FoundServerList
    End Function

    ''' <summary>
    ''' <para>Handles the server finder response.</para>
    ''' <para>Common static handler.</para>
    ''' </summary>
    ''' <param name="parameter">The server finder information packed in an object (<see cref="ServerFinderInformation" />)</param>
    ''' <exception cref="ArgumentNullException">
    ''' <paramref name="parameter" /> is a null reference (Nothing in Visual Basic).
    ''' </exception>
    ''' <exception cref="ArgumentOutOfRangeException">
    ''' <paramref name="parameter" /> is not of <see cref="ServerFinderInformation" /> type.
    ''' </exception>
    Private Overloads Shared Sub SearchForLicensingServersResponse(ByVal parameter As Object)
        ' SERVER FINDER
        ' Validate parameters
        If (parameter Is Nothing) Then
            Throw New ArgumentNullException("parameter")
        End If
        If Not (TypeOf parameter Is ServerFinderInformation) Then
            Throw New ArgumentOutOfRangeException("parameter")
        End If

        ' Get the server finder information passed in as a parameter
        Dim serverFinderInfo As ServerFinderInformation = DirectCast(parameter, ServerFinderInformation)

        ' FIND SERVER INFORMATION
        Do
            Try
                ' Receive server info
                Dim receiveBuffer As Byte() = serverFinderInfo.BroadcastClient.Receive(serverFinderInfo.BroadcastEndPoint)

                ' Deserialize the buffer response
                Dim foundServerInfo As BroadcastResponse
                Using bufferStream As New MemoryStream(receiveBuffer)
                    Dim formatter As New BinaryFormatter() With {.AssemblyFormat = Formatters.FormatterAssemblyStyle.Simple, .Binder = New MessageContentBinder()}
                    foundServerInfo = DirectCast(formatter.Deserialize(bufferStream), BroadcastResponse)
                End Using

                ' Store the found server information
                SyncLock (FoundServerList)
                    FoundServerList.Add(foundServerInfo)
                End SyncLock
            Catch ex As ObjectDisposedException
                ' The search is over and its client closed: the thread ends instead of spinning until it is aborted
                Return
            Catch
            End Try
        Loop
    End Sub

#End Region

End Class
