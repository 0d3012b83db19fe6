Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Checksums of message content (SHA-1, the 20 bytes a GatekeeperMessage header carries) and of
''' files (CRC-32, as zip entries record it).
''' </summary>
<CLSCompliant(False)>
Public NotInheritable Class ChecksumHelper

    ''' <summary>
    ''' Built once when the type is first used. Entry n is the CRC of the single byte n after eight
    ''' shift steps.
    ''' </summary>
    Private Shared ReadOnly Crc32Table As UInt32() = CreateCrc32Table()

    Public Shared Function CalculateHash(content As Byte()) As Byte()
        Using sha As SHA1 = SHA1.Create()
            ' Nothing hashes as empty input, so the result is always 20 bytes.
            Return sha.ComputeHash(If(content, New Byte() {}))
        End Using
    End Function

    Public Shared Function ConvertHexByteArrayToString(bytes As Byte()) As String
        If bytes Is Nothing Then Return String.Empty
        ' Example: {&H0A, &HFF} gives "0AFF", in upper case; Nothing gives an empty string.
        Return BitConverter.ToString(bytes).Replace("-", String.Empty)
    End Function

    ''' <summary>
    ''' Reads from the stream's current position to its end and does not rewind it. The register
    ''' starts at all ones and is inverted at the end, so an empty stream gives 0.
    ''' </summary>
    Public Shared Function CalculateCrc32(stream As Stream) As UInt32
        Dim crc As UInt32 = &HFFFFFFFFUI
        Dim buffer(8191) As Byte
        Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
        While count > 0
            For i = 0 To count - 1
                ' The low byte of crc XOR the next input byte picks the table entry, which is
                ' XORed with crc shifted right by 8.
                crc = Crc32Table(CInt((crc Xor buffer(i)) And &HFFUI)) Xor (crc >> 8)
            Next
            count = stream.Read(buffer, 0, buffer.Length)
        End While
        Return Not crc
    End Function

    Private Shared Function CreateCrc32Table() As UInt32()
        Dim table(255) As UInt32
        For n As UInt32 = 0 To 255
            Dim c As UInt32 = n
            For k = 0 To 7
                c = If((c And 1UI) = 1UI, &HEDB88320UI Xor (c >> 1), c >> 1)
            Next
            table(CInt(n)) = c
        Next
        Return table
    End Function

End Class
