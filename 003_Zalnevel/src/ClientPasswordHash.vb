Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Hashes a password with Rfc2898DeriveBytes (PBKDF2, 11000 iterations) into 24 bytes. Setting
''' PlainTextPassword is what triggers hashing. The salt is generated on the first hash and then
''' reused for the life of the instance.
''' </summary>
Public Class ClientPasswordHash
    Private Const SALT_SIZE As Integer = 23
    Private Const HASH_SIZE As Integer = 24
    Private Const ITERATIONS As Integer = 11000

    Public Sub New()
    End Sub

    Public Sub New(ByVal plainTextPassword As String)
        Me.PlainTextPassword = plainTextPassword
    End Sub

    Private _salt As Byte() = Nothing
    Private _encryptedPassword As Byte()
    Private _plainTextPassword As String = String.Empty

    ''' <summary>
    ''' Convert.ToBase64String throws while _salt is still Nothing, that is, until a hash has been
    ''' made.
    ''' </summary>
    Public ReadOnly Property Salt As String
        Get
            Return Convert.ToBase64String(_salt)
        End Get
    End Property

    Public ReadOnly Property SaltBytes As Byte()
        Get
            Return _salt
        End Get
    End Property

    Public ReadOnly Property HashBytes As Byte()
        Get
            Return _encryptedPassword
        End Get
    End Property

    Public WriteOnly Property PlainTextPassword As String
        Set(ByVal value As String)
            ' The field starts as String.Empty and VB string equality treats Nothing as empty. So
            ' assigning Nothing or "" to a fresh instance exits here without hashing or throwing.
            If value = _plainTextPassword Then Exit Property
            ' The value is stored before hashing. A whitespace-only password that makes CreateHash
            ' throw therefore stays stored next to the previous hash bytes.
            _plainTextPassword = value
            CreateHash()
        End Set
    End Property

    Private Sub CreateHash()
        If _plainTextPassword Is Nothing OrElse _plainTextPassword.Trim().Length = 0 Then
            Throw New ArgumentNullException("PlainTextPassword", "PlainTextPassword cannot be blank.")
        End If
        If _salt Is Nothing Then
            Using rngProvider As New RNGCryptoServiceProvider()
                _salt = New Byte(HASH_SIZE - 1) {}
                rngProvider.GetBytes(_salt)
            End Using
        End If

        Using deriveBytes As New Rfc2898DeriveBytes(_plainTextPassword, _salt, ITERATIONS)
            _encryptedPassword = deriveBytes.GetBytes(HASH_SIZE)
        End Using
    End Sub

    ''' <summary>
    ''' Uses only its arguments, not instance state. Passing SaltBytes and a candidate password
    ''' reproduces HashBytes when the password matches.
    ''' </summary>
    Public Function HashPassword(salt As Byte(), plainTextPassword As String) As Byte()
        Using deriveBytes As New Rfc2898DeriveBytes(plainTextPassword, salt, ITERATIONS)
            Return deriveBytes.GetBytes(HASH_SIZE)
        End Using
    End Function

    ''' <summary>
    ''' Zeros the arrays in place. SaltBytes and HashBytes return these same arrays, so callers
    ''' holding them see zeros too.
    ''' </summary>
    Public Sub ClearBytes()
        If _salt IsNot Nothing Then
            Array.Clear(_salt, 0, _salt.Length)
        End If
        If _encryptedPassword IsNot Nothing Then
            Array.Clear(_encryptedPassword, 0, _encryptedPassword.Length)
        End If
    End Sub
End Class
