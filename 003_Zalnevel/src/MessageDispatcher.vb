Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Collections.Generic

Friend NotInheritable Class MessageDispatcher

    Private Const SecondsToWaitForResponse As Integer = 30

    Private ReadOnly _sendLock As New Object
    Private ReadOnly _receiveLock As New Object
    Private ReadOnly _tcpClient As TcpClient
    Private ReadOnly _tcpStream As NetworkStream
    Private _receivingThread As Thread
    Private _sendingThread As Thread
    Private ReadOnly _eventCallback As ProcessResponseEventCallbackDelegate

    Private _disconnecting As Boolean
    Private _continueSending As Boolean
    Private _continueReceiving As Boolean

    Private ReadOnly _messagesToSend As Queue(Of MessageToSend) = New Queue(Of MessageToSend)
    Private ReadOnly _messageResponses As List(Of GatekeeperMessage) = New List(Of GatekeeperMessage)

    Private _localEndPointBytes As Byte() = Nothing
    Friend Property LocalEndPointBytes As Byte()
        Get
            If _localEndPointBytes?.Length > 0 Then
                Return _localEndPointBytes
            End If

            Return CType(_tcpClient.Client.LocalEndPoint, IPEndPoint).Address.GetAddressBytes()
        End Get
        Set(ByVal value As Byte())
            _localEndPointBytes = value
        End Set
    End Property

    Friend Sub New(tcpClient As TcpClient, eventCallback As ProcessResponseEventCallbackDelegate)
        _eventCallback = eventCallback
        _tcpClient = tcpClient
        _tcpClient.ReceiveTimeout = 0 ''// no timeout
        _tcpStream = tcpClient.GetStream()
        _disconnecting = False
        StartSendingThread()
        StartReceivingThread()
    End Sub

    Friend Sub Disconnect()
        SyncLock _sendLock ''// the flag is checked and set under a lock, so one thread runs the teardown
            If _disconnecting Then Return ''// TCP; one quit should signal other to quit
            _disconnecting = True
        End SyncLock
        Try
            Try
                SyncLock _sendLock
                    _continueSending = False
                End SyncLock
                SyncLock _receiveLock
                    _continueReceiving = False
                End SyncLock
                SyncLock _messagesToSend
                    _messagesToSend.Clear()
                    _messagesToSend.Enqueue(Nothing)
                End SyncLock
                SyncLock _messageResponses
                    _messageResponses.Clear()
                    _messageResponses.Add(Nothing)
                End SyncLock
                SyncLock _sendLock
                    Monitor.PulseAll(_sendLock)
                End SyncLock
                SyncLock _receiveLock
                    Monitor.PulseAll(_receiveLock)
                End SyncLock
            Catch
            End Try
        Finally
            CloseSendingThread()
            CloseReceivingThread()
            If _tcpStream IsNot Nothing Then
                _tcpStream.Close()
                _tcpStream.Dispose()
            End If
            If _tcpClient IsNot Nothing Then
                _tcpClient.Close()
            End If
            _disconnecting = False
        End Try
    End Sub

    Private Sub StartSendingThread()
        _continueSending = True
        _sendingThread = New Thread(AddressOf SendMessagesThreadProc)
        _sendingThread.Name = "MessageDispatchSender"
        _sendingThread.Start()
    End Sub

    Private Sub StartReceivingThread()
        _continueReceiving = True
        _receivingThread = New Thread(AddressOf ReceiveMessagesThreadProc)
        _receivingThread.Name = "MessageDispatchReceiver"
        _receivingThread.Start()
    End Sub

    Private Sub CloseReceivingThread()
        If _receivingThread IsNot Nothing Then
            Try
                Try
                    If _disconnecting OrElse Not _receivingThread.Join(5000) Then
                        _receivingThread.Abort()
                    End If
                Catch ex As ThreadAbortException
                    Thread.ResetAbort()
                Catch
                End Try
            Finally
                _receivingThread = Nothing
            End Try
        End If
    End Sub

    Private Sub CloseSendingThread()
        If _sendingThread IsNot Nothing Then
            Try
                Try
                    If Not _sendingThread.Join(5000) Then
                        _sendingThread.Abort()
                    End If
                Catch ex As ThreadAbortException
                    Thread.ResetAbort()
                Catch
                End Try
            Finally
                _sendingThread = Nothing
            End Try
        End If
    End Sub

    Friend Sub SendMessage(message As GatekeeperMessage)
        SendMessage(message, False)
    End Sub

    Friend Function SendMessage(message As GatekeeperMessage, waitForResponse As Boolean) As GatekeeperMessage
        If waitForResponse Then ''// a queued response of this type came after its request timed out; it does not answer this one
            SyncLock _messageResponses
                _messageResponses.RemoveAll(Function(r) r IsNot Nothing AndAlso r.Type = message.Type)
            End SyncLock
        End If
        EnqueueMessage(New MessageToSend(message, waitForResponse))
        Dim response As GatekeeperMessage = Nothing
        If waitForResponse Then
            Dim waitFor As Integer = SecondsToWaitForResponse
            Select Case message.Type
                Case MessageType.ClientUpdateComplete ''// user waiting for client to update database. Database updates could take longer than a few minutes.
                    waitFor = 600 ''// 10 minutes
                Case MessageType.ClientUpdateFileUpload
                    waitFor = 300 ''// 5 minutes
                Case MessageType.DatabaseBackup, MessageType.DatabaseRestore ''// user waiting
                    waitFor = -1 ''// no timeout with waiting for a database backup/restore
                Case MessageType.DatabaseBackupTransferDownload, MessageType.DatabaseBackupTransferUpload
                    waitFor = 600 '' 10 minutes
                Case MessageType.FileTransfer
                    waitFor = 300 '' 5 minutes
                Case MessageType.Repair
                    waitFor = 600   '' must be long enough to let the client do crash recovery. Increasing from 300 to 600 so that we allow 10 minutes for that operation before timing out the request.
                Case MessageType.LoginAsDevice
                Case MessageType.ResetPassword
            End Select

            SyncLock _receiveLock ''// held from each check until the wait releases it, so no pulse comes in between
                ''// watch for the first key value otherwise a response could arrive between checking the message responses (e.g. alternate ack messages)
                While _messageResponses.Count = 0
                    WaitForSendMessageResponse(waitFor, message.Type)
                End While

                While response Is Nothing
                    SyncLock _messageResponses
                        For Each futureResponse As GatekeeperMessage In _messageResponses
                            If futureResponse Is Nothing Then Return Nothing ''// queue is flushing to shut down, don't send back inadvertant result

                            Dim acceptableResponses As New List(Of MessageType)()
                            acceptableResponses.Add(message.Type)
                            acceptableResponses.Add(MessageType.ProgressUpdate)
                            acceptableResponses.Add(MessageType.UserInputRequired)
                            acceptableResponses.Add(MessageType.FullEventResponse)
                            If message.Type = MessageType.LoginStepOne OrElse message.Type = MessageType.LoginStepTwo OrElse message.Type = MessageType.LoginAsDevice OrElse message.Type = MessageType.ReLoginStepOne OrElse message.Type = MessageType.ReLoginStepTwo Then
                                acceptableResponses.Add(MessageType.SessionId)
                            End If
                            If message.Type = MessageType.Ping Then
                                acceptableResponses.Add(MessageType.Pinged)
                            End If
                            If message.Type = MessageType.TokenUsageUpdate Then acceptableResponses.Add(MessageType.TokenUsageSummary)

                            If Not acceptableResponses.Contains(futureResponse.Type) Then Continue For ''// progress response or something

                            ''// found reponse
                            response = futureResponse
                            Exit For
                        Next
                    End SyncLock
                    If (response Is Nothing) Then WaitForSendMessageResponse(waitFor, message.Type)
                End While
            End SyncLock
        End If
        If response IsNot Nothing Then
            SyncLock _messageResponses
                _messageResponses.Remove(response)
            End SyncLock
        End If
        Return response
    End Function

    Private Sub WaitForSendMessageResponse(messageSpecificSecondsToWaitForResponse As Integer, messageType As MessageType)
        SyncLock _receiveLock
            Dim timedOut As Boolean = True
            If messageSpecificSecondsToWaitForResponse = -1 Then ''// unlimited wait
                Monitor.Wait(_receiveLock)
                timedOut = False
            Else
                timedOut = Not Monitor.Wait(_receiveLock, messageSpecificSecondsToWaitForResponse * 1000)
                If timedOut Then
                    Throw New TimeoutException(String.Format("Time-out [{0}s] encountered for '{1}' message type", messageSpecificSecondsToWaitForResponse, messageType.ToString()))
                End If
            End If
        End SyncLock
    End Sub

    Private Sub EnqueueMessage(msgToEnqueue As MessageToSend)
        SyncLock _messagesToSend
            _messagesToSend.Enqueue(msgToEnqueue)
        End SyncLock
        SyncLock _sendLock
            Monitor.PulseAll(_sendLock)
        End SyncLock
    End Sub

    Private Sub SendMessagesThreadProc()
        Try
            Do While _continueSending
                Dim msgToSend As MessageToSend
                SyncLock _sendLock
                    While _messagesToSend.Count = 0
                        Monitor.Wait(_sendLock)
                    End While
                    SyncLock _messagesToSend
                        ''// Dequeue gives us the instant escape we require to kick out .. we just need not to miss the Nothing that kicks it out before it is enqueued
                        msgToSend = _messagesToSend.Dequeue()
                    End SyncLock
                End SyncLock
                If msgToSend Is Nothing Then Return
                msgToSend.Message.Write(_tcpStream)
            Loop
        Catch
            If _continueSending AndAlso _tcpClient IsNot Nothing AndAlso _tcpClient.Connected Then
                EnqueueResponse(Nothing) ''// the waiting callers get the sentinel
            End If
        End Try
    End Sub

    Private Sub ReceiveMessagesThreadProc()
        ''// The loop is in place to protect against a bad ethernet connection that triggers an IO exception.
        ''// When the client constantly reconnects it is a lot of overhead, so setting this limit to sixty tries before closing the client.
        ''// The idea is that one try per second (sixty seconds) allows the bad ethernet to reset itself instead of hammering on the network.

        Dim ioExceptionCount As Integer = 0
        Const MaxIOExceptionAttempts As Integer = 60
        While _continueReceiving
            Try
                Dim msg As GatekeeperMessage = GatekeeperMessage.Read(_tcpStream, (Function() LocalEndPointBytes))
                ioExceptionCount = 0
                If msg Is Nothing Then
                    EnqueueResponse(Nothing)
                    Disconnect()
                    Return
                End If
                Select Case msg.Type
                    Case MessageType.Ping
                        SendMessage(New GatekeeperMessage(MessageType.Pinged, String.Empty))
                    Case MessageType.Logout, MessageType.Kick, MessageType.InformationMessage
                        InvokeEventResponse(msg)
                    Case Else
                        EnqueueResponse(msg)
                End Select
            Catch ex As IOException
                ioExceptionCount += 1
                If ioExceptionCount > MaxIOExceptionAttempts Then
                    ''// don't try any longer
                    EnqueueResponse(Nothing)
                    Disconnect()
                End If
            End Try
        End While
    End Sub

    Private Sub InvokeEventResponse(response As GatekeeperMessage)
        If _eventCallback IsNot Nothing Then
            Try
                _eventCallback.Invoke(response)
            Catch
            End Try
        Else
            EnqueueResponse(response)
        End If
    End Sub

    Private Sub EnqueueResponse(response As GatekeeperMessage)
        SyncLock _messageResponses ''// Nothing is the sentinel of a terminated connection
            _messageResponses.Add(response)
        End SyncLock
        SyncLock _receiveLock
            Monitor.PulseAll(_receiveLock)
        End SyncLock
    End Sub

    Private NotInheritable Class MessageToSend
        Friend Sub New(message As GatekeeperMessage, waitForResponse As Boolean)
            _message = message
            _waitForResponse = waitForResponse
        End Sub

        Private ReadOnly _message As GatekeeperMessage
        Friend ReadOnly Property Message() As GatekeeperMessage
            Get
                Return _message
            End Get
        End Property

        Private ReadOnly _waitForResponse As Boolean
        Friend ReadOnly Property WaitForResponse() As Boolean
            Get
                Return _waitForResponse
            End Get
        End Property
    End Class

End Class
