Imports System.Security.Cryptography
Imports System.Text
Imports Zalnevel

Public Class MessageFramingTests

    ''' <summary>
    ''' Used as the key for the encrypted tests; the reader must be given the same four bytes that
    ''' the writer used.
    ''' </summary>
    Private Shared ReadOnly ClientAddress As Byte() = {127, 0, 0, 1}

    ''' <summary>
    ''' Writes the message to memory, rewinds to the start and reads it back; the callback hands
    ''' Read the optional address, which is Nothing by default.
    ''' </summary>
    Private Shared Function RoundTrip(message As GatekeeperMessage, Optional address As Byte() = Nothing) As GatekeeperMessage
        Using stream As New MemoryStream()
            message.Write(stream)
            stream.Position = 0
            Dim getEndPoint As GatekeeperMessage.GetEndPointCallback = Function() address
            Return GatekeeperMessage.Read(stream, getEndPoint, True)
        End Using
    End Function

    <Fact>
    Public Sub PlainMessageIsReadBack()
        Dim sent As New GatekeeperMessage(MessageType.LoginStepOne, "user")
        Dim received = RoundTrip(sent)
        Assert.Equal(MessageType.LoginStepOne, received.Type)
        Assert.Equal("user", received.Content)
        Assert.Equal(sent.Checksum, received.Checksum)
        ' The checksum is expected to survive the round trip unchanged and to be 40 characters
        ' long.
        Assert.Equal(40, received.Checksum.Length)

        ' A network stream may hand out the header in pieces.
        Using stream As New MemoryStream()
            sent.Write(stream)
            ' Each call to TrickleStream yields at most 16 bytes, so Read must keep reading until
            ' the frame is whole; a plain message needs no address, so Nothing serves as the
            ' callback.
            Assert.Equal("user", GatekeeperMessage.Read(New TrickleStream(stream.ToArray()), Nothing, True).Content)
        End Using
    End Sub

    ''' <summary>A stream that hands out at most 16 bytes a read.</summary>
    Private NotInheritable Class TrickleStream
        Inherits MemoryStream
        Public Sub New(bytes As Byte())
            MyBase.New(bytes)
        End Sub
        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            ' Passing count on to the base stream but capped at 16; a short read is legal for any
            ' stream, so readers have to loop.
            Return MyBase.Read(buffer, offset, Math.Min(count, 16))
        End Function
    End Class

    <Fact>
    Public Sub EncryptedMessageNeedsTheClientAddress()
        ' A ChangePassword message built with an address is encrypted, and it reads back only when
        ' the reader is given that same address.
        Dim received = RoundTrip(New GatekeeperMessage(MessageType.ChangePassword, "secret", ClientAddress), ClientAddress)
        Assert.Equal("secret", received.Content)

        ' With no address the read is expected to fail with ArgumentOutOfRangeException, and with
        ' a different address decryption is expected to fail with CryptographicException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() RoundTrip(New GatekeeperMessage(MessageType.ChangePassword, "secret", ClientAddress), Nothing))
        Assert.Throws(Of CryptographicException)(Function() RoundTrip(New GatekeeperMessage(MessageType.ChangePassword, "secret", ClientAddress), New Byte() {10, 0, 0, 9}))
    End Sub

    <Fact>
    Public Sub CorruptedChecksumOrHeaderIsRefused()
        Using stream As New MemoryStream()
            Call New GatekeeperMessage(MessageType.Ping, "payload").Write(stream)
            Dim bytes = stream.ToArray()
            ' Inverting byte 12 is expected to make Parse refuse the frame with
            ' InvalidOperationException; zeroing byte 0 as well then gives FormatException, so the
            ' header is checked before the checksum.
            bytes(12) = bytes(12) Xor CByte(&HFF)
            Assert.Throws(Of InvalidOperationException)(Function() GatekeeperMessage.Parse(bytes, Nothing))
            bytes(0) = 0
            Assert.Throws(Of FormatException)(Function() GatekeeperMessage.Parse(bytes, Nothing))
        End Using
        ' Ten zero bytes are expected to yield Nothing rather than throw.
        Assert.Null(GatekeeperMessage.Read(New MemoryStream(New Byte(9) {}), Nothing))
    End Sub

    <Fact>
    Public Sub FileTransferFrameCarriesTheFile()
        ' For FileTransfer the content is a file name; the reader is expected to write the file
        ' into TargetDirectory and return its full path as Content.
        Dim folder = Isolated.NewFolder()
        File.WriteAllText(Path.Combine(folder, "backup.txt"), "file body")
        ' TargetDirectory is shared static state, so the outer Finally resets it and other tests
        ' do not write into this folder.
        FileTransfer.TargetDirectory = Path.Combine(folder, "received")
        Try
            Isolated.InFolder(folder,
                Sub()
                    ' The name is relative, so it is sent while InFolder runs the check against
                    ' the temporary folder.
                    Dim received = RoundTrip(New GatekeeperMessage(MessageType.FileTransfer, "backup.txt"))
                    Assert.Equal(MessageType.FileTransfer, received.Type)
                    Assert.Equal(Path.Combine(folder, "received", "backup.txt"), received.Content)
                    Assert.Equal("file body", File.ReadAllText(received.Content))
                End Sub)
            ' A file of the program folder travels as a path beginning with a period, and lands in the target directory.
            Dim programFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Path.GetFileName(folder) & ".txt")
            File.WriteAllText(programFile, "program file")
            Try
                Dim landed = RoundTrip(New GatekeeperMessage(MessageType.FileTransfer, programFile))
                Assert.Equal(Path.Combine(folder, "received", Path.GetFileName(programFile)), landed.Content)
                Assert.Equal("program file", File.ReadAllText(landed.Content))
            Finally
                ' The inner Finally removes the file from the program folder even when an
                ' assertion fails.
                File.Delete(programFile)
            End Try
        Finally
            FileTransfer.TargetDirectory = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub EncryptionRoundTripAndWrongKey()
        Dim data = Encoding.UTF8.GetBytes("licence data")
        ' The same four address bytes act as the key for Encrypt and Decrypt.
        Dim encrypted = EncryptionHelper.Encrypt(data, ClientAddress)
        Assert.NotEqual(data, encrypted)
        Assert.Equal(data, EncryptionHelper.Decrypt(encrypted, ClientAddress))
        ' Decrypting with another address is expected to throw, while an empty address is refused
        ' earlier, by Encrypt, with ArgumentNullException.
        Assert.Throws(Of CryptographicException)(Function() EncryptionHelper.Decrypt(encrypted, New Byte() {1, 2, 3, 4}))
        Assert.Throws(Of ArgumentNullException)(Function() EncryptionHelper.Encrypt(data, New Byte() {}))
    End Sub

    <Fact>
    Public Sub PasswordHashIsRepeatableWithTheSameSalt()
        ' The salt is expected to be 24 bytes long; hashing the same password with that salt must
        ' reproduce HashBytes, and changing only the case of one letter must not.
        Dim hash As New ClientPasswordHash("Password1")
        Assert.Equal(24, hash.SaltBytes.Length)
        Assert.Equal(hash.HashBytes, hash.HashPassword(hash.SaltBytes, "Password1"))
        Assert.NotEqual(hash.HashBytes, hash.HashPassword(hash.SaltBytes, "password1"))
        ' A password of spaces only is refused in the same way as a missing one.
        Assert.Throws(Of ArgumentNullException)(Function() New ClientPasswordHash("   "))
    End Sub

End Class
