Option Strict On
Option Explicit On

Imports Zalnevel.MessageTypes
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Friend NotInheritable Class MessageDispatcher

#Region " Constants "

    ' The number of seconds the dispatcher waits for message response
    Private Const SecondsToWaitForResponse As Integer = 30

#End Region

#Region " Classes "

    ' Internal data structure for tracking sent messages
    Private NotInheritable Class MessageToSend

        '
        ' Properties
        '
        Friend ReadOnly Property Message() As GatekeeperMessage
            Get
                Return Me._message
            End Get
        End Property

        Friend ReadOnly Property WaitForResponse() As Boolean
            Get
                Return Me._waitForResponse
            End Get
        End Property

        '
        ' Constructor
        '
        Friend Sub New(ByVal messageToSend As GatekeeperMessage, ByVal responseRequired As Boolean)
            Me._message = messageToSend
            Me._waitForResponse = responseRequired
        End Sub

        '
        ' Private fields
        '
        Private ReadOnly _message As GatekeeperMessage
        Private ReadOnly _waitForResponse As Boolean

    End Class

#End Region

#Region " Private Members "

    ' Synchronization
    Private ReadOnly _sendLock As Object
    Private ReadOnly _receiveLock As Object

    ' Core components
    Private ReadOnly _tcpClient As TcpClient
    Private ReadOnly _tcpStream As NetworkStream
    Private _receivingThread As Thread
    Private _sendingThread As Thread
    Private ReadOnly _eventCallback As ProcessResponseEventCallbackDelegate

    ' Flags
    Private _disconnecting As Boolean
    Private _continueSending As Boolean
    Private _continueReceiving As Boolean

    ' Queues
    Private ReadOnly _messagesToSend As Queue(Of MessageToSend)
    Private ReadOnly _messageResponses As List(Of GatekeeperMessage)

    Private _localEndPointBytes As Byte() = Nothing

#End Region

#Region " Properties "

    '
    ' Constructor
    '
    Friend Sub New(ByVal tcpClient As TcpClient, ByVal eventCallback As ProcessResponseEventCallbackDelegate)

        ' Initialize synchronization
        Me._sendLock = New Object()
        Me._receiveLock = New Object()

        ' Initialize member fields
        Me._eventCallback = eventCallback
        Me._tcpClient = tcpClient
        Me._tcpClient.ReceiveTimeout = 0 ' set the receive time-out to zero
        Me._tcpStream = Me._tcpClient.GetStream()

        ' Initialize message queues
        Me._messagesToSend = New Queue(Of MessageToSend)()
        Me._messageResponses = New List(Of GatekeeperMessage)()

        ' Initialize flags
        Me._disconnecting = False

        ' Start the sender and receiver threads
        StartSendingThread()
        StartReceivingThread()
    End Sub

    ' Returns the local end-point as a byte array
    Friend Property LocalEndPointBytes As Byte()
        Get
            ' Set the local end-point
            If ((Me._localEndPointBytes IsNot Nothing) AndAlso (Me._localEndPointBytes.Length > 0)) Then
                ' the database server address is set
                Return Me._localEndPointBytes
            End If

            ' otherwise, take the database server address from the TCP client socket information
            Return DirectCast(Me._tcpClient.Client.LocalEndPoint, IPEndPoint).Address.GetAddressBytes()
        End Get
        Set(value As Byte())
            Me._localEndPointBytes = value
        End Set
    End Property

#End Region

#Region " Functions "

    ' Method to close the dispatcher and desposes all resources
    Friend Sub Disconnect()
        ' The flag is checked and set under the send lock, so only one thread runs the teardown
        SyncLock (Me._sendLock)
            If (Me._disconnecting) Then
                Return
            End If 'disconnection already in progress in another thread, so exits

            ' Set the disconnecting flag
            Me._disconnecting = True
        End SyncLock
        Try
            ' Notify the worker threads to close
            SyncLock (Me._sendLock)
                Me._continueSending = False
            End SyncLock
            SyncLock (Me._receiveLock)
                Me._continueReceiving = False
            End SyncLock
            SyncLock Me._messagesToSend
                Me._messagesToSend.Clear()
                Me._messagesToSend.Enqueue(Nothing)
            End SyncLock
            SyncLock Me._messageResponses
                Me._messageResponses.Clear()
                Me._messageResponses.Add(Nothing)
            End SyncLock

            ' Pulse (awake) the sending and receiving threads
            SyncLock (Me._sendLock)
                Monitor.PulseAll(Me._sendLock)
            End SyncLock
            SyncLock (Me._receiveLock)
                Monitor.PulseAll(Me._receiveLock)
            End SyncLock
        Catch
            ' Ignore errors during disconnection
        Finally
            ' Close and dispose all threading and underlying objects
            CloseSendingThread()
            CloseReceivingThread()
            If (Me._tcpStream IsNot Nothing) Then
                ' note: For Visual Basic or C#, if you intend to dispose of an object that implements IDisposable (IDisposable), do not call Dispose 
                ' directly in your code. Instead, call the Close() method. Close() internally calls the Dispose method and is available for 
                ' coding convenience.
                Me._tcpStream.Close()
                Me._tcpStream.Dispose()
            End If
            If (Me._tcpClient IsNot Nothing) Then
                ' note: For Visual Basic or C#, if you intend to dispose of an object that implements IDisposable (IDisposable), do not call Dispose 
                ' directly in your code. Instead, call the Close() method. Close() internally calls the Dispose method and is available for 
                ' coding convenience.
                Me._tcpClient.Close()
            End If
            Me._disconnecting = False
        End Try
    End Sub

    ' Local Functions
    Private Sub StartSendingThread()
        Me._continueSending = True
        Me._sendingThread = New Thread(New ThreadStart(AddressOf SendMessagesThreadProc))
        Me._sendingThread.Name = "MessageDispatchSender"
        Me._sendingThread.Start()
    End Sub

    Private Sub StartReceivingThread()
        Me._continueReceiving = True
        Me._receivingThread = New Thread(New ThreadStart(AddressOf ReceiveMessagesThreadProc))
        Me._receivingThread.Name = "MessageDispatchReceiver"
        Me._receivingThread.Start()
    End Sub

    Private Sub CloseReceivingThread()
        If (Me._receivingThread IsNot Nothing) Then
            Try
                If (Me._disconnecting OrElse Not (Me._receivingThread.Join(5000))) Then
                    Me._receivingThread.Abort()
                End If
            Catch ex As ThreadAbortException
                ' Ignore thread abort exception
                Thread.ResetAbort()
            Catch
                ' Ignore exception
            Finally
                ' No need for this thread in case it failed/succeeded
                Me._receivingThread = Nothing
            End Try
        End If
    End Sub

    Private Sub CloseSendingThread()
        If (Me._sendingThread IsNot Nothing) Then
            Try
                If Not (Me._sendingThread.Join(5000)) Then
                    Me._sendingThread.Abort()
                End If
            Catch ex As ThreadAbortException
                ' Ignore thread abort exception
                Thread.ResetAbort()
            Catch
                ' Ignore exception
            Finally
                ' No need for this thread in case it failed/succeeded
                Me._sendingThread = Nothing
            End Try
        End If
    End Sub

    ' Sends a message on the Network connection. 
    Friend Sub SendMessage(ByVal message As GatekeeperMessage)
        ' Route this call
        SendMessage(message, False)
    End Sub

    ' Sends a message on the Network connection. 
    ' If true is passed in the waitForResponse parameter then the function waits for a response from the server.
    Friend Function SendMessage(ByVal message As GatekeeperMessage, ByVal waitForResponse As Boolean) As GatekeeperMessage

        ' A response of this type still queued came after its request timed out: it does not answer this one
        If (waitForResponse) Then
            SyncLock Me._messageResponses
                Me._messageResponses.RemoveAll(Function(response) response IsNot Nothing AndAlso response.Type = message.Type)
            End SyncLock
        End If

        ' Enqueue the message
        EnqueueMessage(New MessageToSend(message, waitForResponse))

        ' If required to wait, then get the corresponding response from the response queue
        Dim messageResponse As GatekeeperMessage = Nothing
        If (waitForResponse) Then
            Dim waitTime As Integer = SecondsToWaitForResponse ' wait for message response for 30 seconds
            ' Increase the default wait time for certain messages that require more processing time

            'setting "waitTime" on a message-type base
            Select Case message.Type
                Case MessageType.ClientUpdateComplete
                    waitTime = 60 * 10 '10 minutes
                Case MessageType.ClientUpdateFileUpload
                    waitTime = 60 * 5 '5 minutes
                Case MessageType.DatabaseBackup, MessageType.DatabaseRestore
                    waitTime = -1 'wait indefinitely
                Case MessageType.DatabaseBackupTransferDownload, MessageType.DatabaseBackupTransferUpload
                    waitTime = 60 * 10 '10 minutes
                Case MessageType.FileTransfer
                    waitTime = 60 * 5 '5 minutes
                Case MessageType.Repair
                    waitTime = 60 * 10 '10 minutes
                Case MessageType.LoginAsDevice
                    ' keep the default wait time
                Case MessageType.ResetPassword
                    ' keep the default wait time
            End Select


            ' The receive lock is held from each check of the responses until the wait releases it,
            ' so a response that arrives in between cannot pulse before this thread waits.
            SyncLock (Me._receiveLock)
                'waiting for response
                Do While Me._messageResponses.Count = 0
                    WaitForSendMessageResponse(waitTime, message.Type)
                Loop

                ' Try and match the correct response to the message, if the correct response isn't found keep searching for an appropriate response
                'we need to correctly map the response the the message sent, so we use the Queue for this.
                Do Until messageResponse IsNot Nothing
                    SyncLock Me._messageResponses
                        For Each response As GatekeeperMessage In Me._messageResponses
                            If response Is Nothing Then
                                Exit Do
                            End If

                            'Note: Apparently there is an incode response to the requests sent from client to server
                            'This list lets the client know which messages are recieved by which response.
                            Dim possibleResponses As New List(Of MessageType)()

                            ' Initialize list of possible responses for the current message
                            possibleResponses.Add(message.Type)
                            possibleResponses.Add(MessageType.Error)
                            possibleResponses.Add(MessageType.Logout)
                            possibleResponses.Add(MessageType.Kick)

                            If (message.Type = MessageType.LoginStepOne) OrElse
                                    (message.Type = MessageType.LoginStepTwo) OrElse
                                    (message.Type = MessageType.LoginAsDevice) OrElse
                                    (message.Type = MessageType.ReLoginStepOne) OrElse
                                    (message.Type = MessageType.ReLoginStepTwo) Then
                                ' These messages may also be answered by the login failed response
                                possibleResponses.Add(MessageType.LoginFailed)
                            End If

                            If (message.Type = MessageType.Ping) Then
                                possibleResponses.Add(MessageType.PingReply)
                            End If

                            If (message.Type = MessageType.TokenUsageUpdate) Then
                                possibleResponses.Add(MessageType.TokenUsageSummary)
                            End If

                            ' Extract the correct response (if any) for the particular message
                            If (possibleResponses.Contains(response.Type)) Then
                                'got the correct response!
                                ' THIS IS THE CORRECT RESPONSE TO THE MESSAGE
                                messageResponse = response
                                Exit For
                            End If
                        Next
                    End SyncLock
                    If messageResponse Is Nothing Then
                        WaitForSendMessageResponse(waitTime, message.Type)
                    End If
                Loop
            End SyncLock
        End If

        ' The caller is responsible for disposing the response object
        If (messageResponse IsNot Nothing) Then
            SyncLock Me._messageResponses
                Me._messageResponses.Remove(messageResponse)
            End SyncLock
        End If
        Return messageResponse
    End Function

    Private Sub WaitForSendMessageResponse(ByVal messageSpecificSecondsToWaitForResponse As Integer, ByVal sentMessageType As MessageType)
        'wait for response
        SyncLock (Me._receiveLock)
            If (messageSpecificSecondsToWaitForResponse = -1) Then 'checking if it is a (private) sentinel constant value in the enum "-1" that represents the "infinite time" to wait for response
                Monitor.Wait(Me._receiveLock)
            ElseIf Not (Monitor.Wait(Me._receiveLock, messageSpecificSecondsToWaitForResponse * 1000)) Then
                ' Throw a timeout exception if no response was received in the specified time
                Throw New TimeoutException(String.Format("Time-out [{0}s] encountered for '{1}' message type", messageSpecificSecondsToWaitForResponse, sentMessageType.ToString()))
            End If
        End SyncLock
    End Sub

    Private Sub EnqueueMessage(ByVal msgToEnqueue As MessageToSend)
        ' Enqueue the message
        SyncLock Me._messagesToSend
            Me._messagesToSend.Enqueue(msgToEnqueue)
        End SyncLock

        ' Pulse (awake) the sending thread
        SyncLock (Me._sendLock)
            Monitor.PulseAll(Me._sendLock)
        End SyncLock
    End Sub

    ' Sending thread procedure
    Private Sub SendMessagesThreadProc()
        Try
            Do While Me._continueSending
                ' Wait for for a message to send from the message queue
                Dim msgToSend As MessageToSend
                SyncLock (Me._sendLock)
                    Do While (Me._messagesToSend.Count = 0) 'queue is empty
                        Monitor.Wait(Me._sendLock) 'waits for a pulse message
                    Loop

                    ' Dequeue a message to send
                    '(we need to lock it again, because the Count function and Dequeue are non-atomic, so we need lock ownership to be in the 
                    ' same thread though all the code is not interrupted by another thread in the meantime)
                    SyncLock Me._messagesToSend
                        msgToSend = Me._messagesToSend.Dequeue()
                    End SyncLock
                End SyncLock
                If (msgToSend Is Nothing) Then
                    'if the sentinel NULL message is enqueued by the Disconnect() method, then the thread should stop.
                    Return
                End If
                ' Send the message
                msgToSend.Message.Write(Me._tcpStream, True)
            Loop ' send another message
        Catch
            ' Connection has been terminated
            'an exception on this operation means that the Gatekeeper is gone.
            If (Me._continueSending) AndAlso (Me._tcpClient IsNot Nothing) AndAlso (Me._tcpClient.Connected) Then
                'if the client is not stopping then this exception is unexpected: the waiting callers get the sentinel
                EnqueueResponse(Nothing)
            End If
        End Try
    End Sub

    ' Receiving thread procedure
    Private Sub ReceiveMessagesThreadProc()
        Dim errorCount As Integer = 0

        While (Me._continueReceiving)
            Try
                ' Wait for for a message to arrive on the network stream
                Dim message As GatekeeperMessage = GatekeeperMessage.Read(Me._tcpStream, Function()
                                                                                             Return LocalEndPointBytes
                                                                                         End Function, True)
                errorCount = 0
                If (message Is Nothing) Then
                    ' Connection has been terminated
                    EnqueueResponse(Nothing)
                    Disconnect()
                    Exit While 'thread is stopping
                End If

                ' Process the received message
                Select Case message.Type
                    Case MessageType.Ping
                        'response to Gatekeeper request
                        SendMessage(New GatekeeperMessage(MessageType.PingReply, String.Empty))
                    Case MessageType.Logout, MessageType.Kick, MessageType.InformationMessage
                        ' Invoke the event callback with the message parameter
                        InvokeEventResponse(message)
                    Case Else
                        ' Enqueue response message
                        EnqueueResponse(message)
                End Select
            Catch ex As IOException
                errorCount += 1
                'an exception on this operation means that the Gatekeeper is gone.
                If (errorCount > 60) Then
                    EnqueueResponse(Nothing)
                    ' Connection has been terminated
                    Disconnect()
                End If
            End Try
        End While
    End Sub

    Private Sub InvokeEventResponse(ByVal response As GatekeeperMessage)
        ' Invoke the event callback with the response
        If (Me._eventCallback IsNot Nothing) Then
            Try
                Me._eventCallback(response)
            Catch
            End Try
        Else
            EnqueueResponse(response)
        End If
    End Sub

    Private Sub EnqueueResponse(ByVal response As GatekeeperMessage)
        ' Enqueue the response messageResponses; Nothing is the sentinel of a terminated connection
        SyncLock Me._messageResponses
            Me._messageResponses.Add(response)
        End SyncLock

        ' Pulse (awake) the receiving thread
        SyncLock (Me._receiveLock)
            Monitor.PulseAll(Me._receiveLock)
        End SyncLock
    End Sub

#End Region

End Class
