Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypt and Decrypt derive their key the same way from the same key bytes, and a round trip
''' succeeds only under that condition.
''' </summary>
Public Class EncryptionHelper
    ''' <summary>
    ''' Hashes a fixed ASCII salt followed by the password with MD5, giving a 16-byte key that suits
    ''' 128-bit Rijndael. A missing or empty password throws before any hashing.
    ''' </summary>
    Private Shared Function DeriveKey(password As Byte()) As Byte()
        If password Is Nothing OrElse password.Length = 0 Then
            Throw New ArgumentNullException(NameOf(password))
        End If

        Dim salt As Byte() = Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")
        ' VB array bounds are inclusive, so this buffer is one byte longer than salt plus password
        ' and ends in a zero that is hashed as well; changing this layout changes every derived
        ' key.
        Dim saltedPassword As Byte() = New Byte(salt.Length + password.Length) {}
        Array.Copy(salt, saltedPassword, salt.Length)
        Array.Copy(password, 0, saltedPassword, salt.Length, password.Length)
        ClearBytes(salt)
        Return (New MD5CryptoServiceProvider()).ComputeHash(saltedPassword)
    End Function

    ''' <summary>
    ''' Encrypts the Base64 text of the data rather than the raw bytes, so Decrypt must read text
    ''' and decode Base64. The argument checks sit before the Try, so their exceptions are not
    ''' wrapped.
    ''' </summary>
    Public Shared Function Encrypt(plainTextData As Byte(), key As Byte()) As Byte()
        If plainTextData Is Nothing OrElse plainTextData.Length = 0 Then Throw New ArgumentNullException(NameOf(plainTextData))
        If key Is Nothing OrElse key.Length = 0 Then Throw New ArgumentNullException(NameOf(key))

        Dim encryptedData As Byte()
        Dim derivedKey As Byte() = Nothing
        Dim crypto As New RijndaelManaged()

        Try
            Using ms As New MemoryStream
                derivedKey = DeriveKey(key)
                ' Decrypt builds the same fresh 16-byte IV, and the two methods rely on that to
                ' pair up.
                Using encryptor = crypto.CreateEncryptor(derivedKey, New Byte(15) {})
                    Using cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                        Using sw As New StreamWriter(cs)
                            sw.Write(Convert.ToBase64String(plainTextData))
                            ' Closing the writer also closes the crypto stream, which writes the
                            ' final padded block before ms is read.
                            sw.Close()
                        End Using
                        cs.Close()
                    End Using
                End Using
                ms.Close()
                encryptedData = ms.ToArray
            End Using
        Catch ex As Exception
            ' Any failure inside the Try is rethrown as CryptographicException, with the cause
            ' kept as the inner exception.
            Throw New CryptographicException("An unexpected error occurred encrypting data.", ex)
        Finally
            ' The derived key is wiped whether or not encryption succeeded.
            If derivedKey IsNot Nothing Then ClearBytes(derivedKey)
            If crypto IsNot Nothing Then crypto.Clear()
        End Try

        Return encryptedData
    End Function

    ''' <summary>
    ''' Reverses Encrypt. A wrong key or damaged data typically fails on padding or on the Base64
    ''' decode, and both are rethrown as CryptographicException.
    ''' </summary>
    Public Shared Function Decrypt(encryptedData As Byte(), key As Byte()) As Byte()
        If encryptedData Is Nothing OrElse encryptedData.Length = 0 Then Throw New ArgumentNullException(NameOf(encryptedData))
        If key Is Nothing OrElse key.Length = 0 Then Throw New ArgumentNullException(NameOf(key))

        Dim plainTextData As Byte()
        Dim derivedKey As Byte() = Nothing
        Dim crypto As New RijndaelManaged()

        Try
            Using ms As New MemoryStream(encryptedData)
                derivedKey = DeriveKey(key)
                Using decryptor As ICryptoTransform = crypto.CreateDecryptor(derivedKey, New Byte(15) {})
                    Using cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)
                        Using sr As New StreamReader(cs)
                            plainTextData = Convert.FromBase64String(sr.ReadToEnd())
                            sr.Close()
                        End Using
                        cs.Close()
                    End Using
                End Using
                ms.Close()
            End Using
        Catch ex As Exception
            Throw New CryptographicException("An unexpected error occurred decrypting data.", ex)
        Finally
            If derivedKey IsNot Nothing Then ClearBytes(derivedKey)
            If crypto IsNot Nothing Then crypto.Clear()
        End Try

        Return plainTextData
    End Function

    ''' <summary>
    ''' Zeros the array in place; Nothing is ignored.
    ''' </summary>
    Public Shared Sub ClearBytes(buffer As Byte())
        If buffer IsNot Nothing Then
            For i = 0 To buffer.Length - 1
                buffer(i) = 0
            Next
        End If
    End Sub
End Class
