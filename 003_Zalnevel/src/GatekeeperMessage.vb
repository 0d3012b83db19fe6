Imports System.IO
Imports System.Text

''' <summary>
''' A message is framed as a 31-byte header, then the content, then ETX and EOT. The file-transfer
''' types instead follow the header with a FileTransfer frame and send no ETX or EOT.
''' </summary>
Public Class GatekeeperMessage
    Private Const SOH As Byte = &H1
    Private Const STX As Byte = &H2
    Private Const ETX As Byte = &H3
    Private Const EOT As Byte = &H4
    Private Const US As Byte = &H1F

    ''' <summary>
    ''' Header layout: byte 0 is SOH, 1 is the type, 2 is US, 3 is the encrypted flag, 4 is US, 5 to
    ''' 8 hold the content length, 9 is US, 10 to 29 hold the checksum and 30 is STX. Content starts
    ''' at 31.
    ''' </summary>
    Public Const HeaderLength As Byte = 31
    Public Const MinimumMessageLength As Byte = 32

    Private Const LocationMessageHeaderStart As Byte = 0
    Private Const LocationMessageType As Byte = 1
    Private Const LocationEncrypted As Byte = 3
    Private Const LocationContentLength As Byte = 5
    Private Const LocationContentChecksum As Byte = 10
    Private Const LocationContentStart As Byte = 31

    ''' <summary>
    ''' Holds the client address bytes, which Write passes to EncryptionHelper as the key. It is
    ''' Nothing for unencrypted messages.
    ''' </summary>
    Private ReadOnly _endPoint As Byte()
    Private ReadOnly _type As MessageType
    ''' <summary>
    ''' Write clears this flag permanently when it finds the content empty.
    ''' </summary>
    Private _encrypted As Boolean
    ''' <summary>
    ''' Computed once, in the constructor, from the plain content. The sender and Parse, which works
    ''' after decryption, therefore hash the same bytes.
    ''' </summary>
    Private ReadOnly _checksum As Byte()
    Private _content As Byte()

    Public Delegate Function GetEndPointCallback() As Byte()

    Public Sub New(type As MessageType, content As String)
        Me.New(type, False, Encoding.ASCII.GetBytes(content), Nothing)
    End Sub

    ''' <summary>
    ''' The overloads taking an address request encryption, but it only takes effect for a non-empty
    ''' address; otherwise the message is sent plain.
    ''' </summary>
    Public Sub New(type As MessageType, content As String, clientAddress As Byte())
        Me.New(type, True, Encoding.ASCII.GetBytes(content), clientAddress)
    End Sub

    Public Sub New(type As MessageType, content As Byte())
        Me.New(type, False, content, Nothing)
    End Sub

    Public Sub New(type As MessageType, content As Byte(), clientAddress As Byte())
        Me.New(type, True, content, clientAddress)
    End Sub

    Private Sub New(type As MessageType, encrypted As Boolean, content As Byte(), clientAddress As Byte())
        _type = type
        _content = content
        If encrypted AndAlso clientAddress IsNot Nothing AndAlso clientAddress.Length <> 0 Then
            _encrypted = True
            _endPoint = clientAddress
        Else
            _encrypted = False
            _endPoint = Nothing
        End If
        _checksum = ChecksumHelper.CalculateHash(_content)
    End Sub

    ''' <summary>
    ''' Reads one message. Returns Nothing if the stream is unreadable, or if it ends before a full
    ''' header or body arrives. A malformed header throws FormatException. getEndPoint supplies the
    ''' address used as the decryption key, so an encrypted message read without it fails in Parse.
    ''' </summary>
    Public Shared Function Read(inputStream As Stream, ByRef getEndPoint As GetEndPointCallback, Optional isCalledFromClient As Boolean = False) As GatekeeperMessage
        If inputStream Is Nothing OrElse Not inputStream.CanRead Then Return Nothing
        Dim headerBytes As Byte() = New Byte(HeaderLength - 1) {}
        Dim bytesRead As Integer = inputStream.Read(headerBytes, 0, headerBytes.Length)
        ' A stream may deliver the header in several reads
        Dim headerBytesRead As Integer = bytesRead
        ' The loop stops once the header is full, or when a read returns 0 at the end of the
        ' stream.
        Do While headerBytesRead > 0 AndAlso bytesRead < HeaderLength
            headerBytesRead = inputStream.Read(headerBytes, bytesRead, HeaderLength - bytesRead)
            bytesRead += headerBytesRead
        Loop

        If bytesRead = 0 OrElse bytesRead < HeaderLength Then Return Nothing

        Dim messageType As MessageType = GetMessageType(headerBytes)
        Dim treatAsFileTransfer As Boolean = False
        If isCalledFromClient Then
            ' A client only receives FileTransfer and DatabaseBackupTransferDownload as files; the
            ' server also receives the upload types that way.
            If messageType = MessageType.FileTransfer OrElse messageType = MessageType.DatabaseBackupTransferDownload Then treatAsFileTransfer = True
        Else
            Select Case messageType
                Case MessageType.FileTransfer, MessageType.DatabaseBackupTransferDownload, MessageType.DatabaseBackupTransferUpload, MessageType.ClientUpdateFileUpload
                    treatAsFileTransfer = True
            End Select
        End If

        ' The message content becomes the local path of the received file; the length and checksum
        ' fields of the header are not used.
        If treatAsFileTransfer Then
            ' Special case for handling file transfers
            Return New GatekeeperMessage(messageType, FileTransfer.Read(inputStream, isCalledFromClient))
        End If

        ' Copy header into message byte buffer
        Dim messageBytes() As Byte = New Byte(GetContentLength(headerBytes) + MinimumMessageLength) {}
        ' Because VB bounds are inclusive, the buffer holds content length plus 33 bytes: a
        ' 31-byte header, the content, ETX and EOT. For 10 content bytes it holds 43.
        headerBytes.CopyTo(messageBytes, 0)

        ' Read the remainder of the message
        Dim offset As Integer = bytesRead
        If headerBytes.Length < messageBytes.Length Then
            Do
                ' A zero-byte read means the stream ended early, so the partial message is
                ' dropped.
                Dim currentBytesRead As Integer = inputStream.Read(messageBytes, offset, messageBytes.Length - offset)
                If currentBytesRead = 0 Then Return Nothing
                offset += currentBytesRead
            Loop Until offset = messageBytes.Length
        End If

        ' Get the clients IP address
        Dim endPoint As Byte() = {}
        If getEndPoint IsNot Nothing Then
            endPoint = getEndPoint()
        End If

        ' Transform bytes to content
        Return Parse(messageBytes, endPoint)
    End Function

    ''' <summary>
    ''' Writes the header, then either the content with ETX and EOT or a FileTransfer frame. The
    ''' checksum sent always comes from the plain content, even when the body is encrypted.
    ''' </summary>
    Public Sub Write(outputStream As Stream, Optional isCalledFromClient As Boolean = False)
        If outputStream Is Nothing Then Throw New ArgumentNullException(NameOf(outputStream))
        ' A stream that cannot be written returns silently, with nothing sent.
        If Not outputStream.CanWrite Then Return

        ' The content is encrypted for this write only, so it stays plain for Content and later writes
        Dim contentToWrite As Byte() = _content
        If _encrypted Then
            If _content.Length = 0 Then
                ' Empty content cannot be encrypted, so it goes out with the flag cleared in the
                ' header.
                _encrypted = False
            Else
                contentToWrite = EncryptionHelper.Encrypt(_content, _endPoint)
            End If
        End If

        ' First write the message header

        Dim headerBytes As Byte() = New Byte(HeaderLength - 1) {}
        headerBytes(LocationMessageHeaderStart) = SOH
        headerBytes(LocationMessageType) = CByte(_type)
        headerBytes(2) = US
        If _encrypted Then headerBytes(LocationEncrypted) = &H1 Else headerBytes(LocationEncrypted) = &H0
        headerBytes(4) = US

        ' Determine the size of the data (in bytes) being transported
        Dim length As Long = 0
        Select Case _type
            Case MessageType.FileTransfer, MessageType.DatabaseBackupTransferDownload, MessageType.DatabaseBackupTransferUpload, MessageType.ClientUpdateFileUpload
                ' The transfer types carry the file size when Content names an existing file, and
                ' 0 otherwise.
                If IO.File.Exists(Content) Then length = New FileInfo(Content).Length
            Case Else
                ' This is the length of the bytes actually sent, so for encrypted content it is
                ' the ciphertext length.
                length = contentToWrite.Length
        End Select

        ' GetBytes of a Long yields 8 bytes at offsets 5 to 12. The separator and checksum then
        ' overwrite 9 to 12, leaving the low four bytes at 5 to 8, which GetContentLength reads
        ' back with ToInt32.
        BitConverter.GetBytes(length).CopyTo(headerBytes, LocationContentLength)
        headerBytes(9) = US
        _checksum.CopyTo(headerBytes, LocationContentChecksum)
        headerBytes(30) = STX

        outputStream.Write(headerBytes, 0, headerBytes.Length)

        ' Now write the content

        Dim treatAsFileTransfer As Boolean = False
        ' For a transfer type to be sent as a file, Content must contain a period. Otherwise its
        ' bytes go out as ordinary content.
        If Not String.IsNullOrEmpty(Content) Then
            If Content.Contains(".") Then
                If _type = MessageType.FileTransfer OrElse _type = MessageType.DatabaseBackupTransferDownload OrElse _type = MessageType.DatabaseBackupTransferUpload OrElse _type = MessageType.ClientUpdateFileUpload Then treatAsFileTransfer = True
            End If
        End If

        ' Special case for handling file transfers
        If treatAsFileTransfer Then
            FileTransfer.Write(outputStream, Content)
        Else
            ' Write content to output stream
            Using stream = New MemoryStream(contentToWrite)
                StreamHelper.ProcessStreamInChunks(stream, outputStream, contentToWrite.Length)
            End Using
            outputStream.WriteByte(ETX)
            outputStream.WriteByte(EOT)
        End If
    End Sub

    Public ReadOnly Property Type() As MessageType
        Get
            Return _type
        End Get
    End Property

    Public ReadOnly Property Checksum() As String
        Get
            Return ChecksumHelper.ConvertHexByteArrayToString(_checksum)
        End Get
    End Property

    ''' <summary>
    ''' Decoding is ASCII, so bytes above 127 come back as '?'.
    ''' </summary>
    Public ReadOnly Property Content() As String
        Get
            Return Encoding.ASCII.GetString(_content)
        End Get
    End Property

    Public ReadOnly Property RawContent() As Byte()
        Get
            ' Returns the internal array itself, so changes made by a caller alter the content but
            ' not the stored checksum.
            Return _content
        End Get
    End Property

    ''' <summary>
    ''' Validates the header and trims trailing zero padding. It then copies out the content,
    ''' decrypts it if flagged, rebuilds the message and compares checksums computed on the plain
    ''' content.
    ''' </summary>
    Public Shared Function Parse(messageBytes As Byte(), clientAddress As Byte()) As GatekeeperMessage
        ValidateHeader(messageBytes)
        If messageBytes.Length < MinimumMessageLength Then Throw New FormatException("Invalid message format; 1000.1")

        ' Get the end transmission byte
        If messageBytes(messageBytes.Length - 1) <> EOT Then
            ' Sometimes the message byte buffer may contain trailing zeros, so skip them if present
            Dim index As Integer = messageBytes.Length - 1
            ' After validation, byte 0 is SOH, so this scan stops at index 0 at the latest.
            Do
                If messageBytes(index) <> 0 Then Exit Do
                index -= 1
            Loop While index >= 0

            ' Trim down the buffer if we located trailing zeros
            If index >= MinimumMessageLength Then
                ' Example: a 45-byte buffer whose EOT sits at index 42, followed by two zeros, is
                ' cut to 43 bytes.
                Array.Resize(messageBytes, index + 1)
            End If

            ' Ensure we trimmed down to the last bytes being EOT
            If messageBytes(messageBytes.Length - 1) <> EOT Then Throw New FormatException("Invalid message format; 1001.5")
        End If

        ' Gather header data
        Dim messageType As MessageType = CType(messageBytes(LocationMessageType), MessageType)
        ' Any nonzero flag byte counts as encrypted.
        Dim encrypted As Boolean = BitConverter.ToBoolean(messageBytes, LocationEncrypted)
        ' Encrypted content needs the client address as its key.
        If encrypted AndAlso (clientAddress Is Nothing OrElse clientAddress.Length = 0) Then Throw New ArgumentOutOfRangeException(NameOf(clientAddress))

        Dim contentLength As Integer = GetContentLength(messageBytes)
        Dim messageChecksum = New Byte(19) {}
        Array.Copy(messageBytes, LocationContentChecksum, messageChecksum, 0, messageChecksum.Length)

        Dim content As Byte()
        If contentLength = 0 Then
            ' No content to process
            content = {}
        Else
            ' Gather content data
            content = New Byte(contentLength - 1) {}
            ' A declared length larger than the buffer makes Array.Copy throw.
            Array.Copy(messageBytes, LocationContentStart, content, 0, content.Length)

            ' Decrypt the message content
            If encrypted Then content = EncryptionHelper.Decrypt(content, clientAddress)
        End If

        ' Build back into message
        Dim msg As New GatekeeperMessage(messageType, False, content, clientAddress)

        ' Last, validate checksum
        If ChecksumHelper.ConvertHexByteArrayToString(messageChecksum) <> msg.Checksum Then Throw New InvalidOperationException()

        ' A message returned here passed the checksum comparison; a mismatch throws
        ' InvalidOperationException with no message, unlike the FormatExceptions used for framing.
        Return msg
    End Function

    Public Shared Function GetMessageType(messageBytes As Byte()) As MessageType
        If messageBytes.Length < HeaderLength Then Throw New ArgumentOutOfRangeException(NameOf(messageBytes))
        ValidateHeader(messageBytes)
        Return CType(messageBytes(LocationMessageType), MessageType)
    End Function

    Public Shared Function GetContentLength(messageBytes As Byte()) As Integer
        If messageBytes.Length < HeaderLength Then Throw New ArgumentOutOfRangeException(NameOf(messageBytes))
        ValidateHeader(messageBytes)
        ' BitConverter reads the four bytes in machine byte order, which matches what Write
        ' produced on the same kind of machine.
        Return BitConverter.ToInt32(messageBytes, LocationContentLength)
    End Function

    ''' <summary>
    ''' Checks SOH, the three US separators and STX at their fixed offsets. The type, flag, length
    ''' and checksum bytes are not checked here.
    ''' </summary>
    Private Shared Sub ValidateHeader(ByRef headerBytes() As Byte)
        If headerBytes Is Nothing OrElse headerBytes.Length = 0 Then Throw New FormatException("Invalid message format; 1000.0")

        ' Verify beginning and ending data
        If headerBytes(LocationMessageHeaderStart) <> SOH Then Throw New FormatException("Invalid message format; 1001.0")
        If headerBytes(2) <> US Then Throw New FormatException("Invalid message format; 1001.1")
        If headerBytes(4) <> US Then Throw New FormatException("Invalid message format; 1001.2")
        If headerBytes(9) <> US Then Throw New FormatException("Invalid message format; 1001.3")
        If headerBytes(30) <> STX Then Throw New FormatException("Invalid message format; 1001.4")
    End Sub

End Class
