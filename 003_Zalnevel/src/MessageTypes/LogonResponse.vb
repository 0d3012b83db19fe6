' Carries a logon reply: the user's principal, two connection strings and salt bytes. All of it is
' fixed once the constructor runs, because every field is ReadOnly and only getters are exposed.
Namespace MessageTypes
	<Serializable()> Public Class LogonResponse

		''' <summary>
		''' The principal serializes through its own GetObjectData, which writes only its identity,
		''' so the identity is all of the principal that travels with this reply.
		''' </summary>
		Private ReadOnly _userPrincipal As Security.ZalnevelPrincipal
		Private ReadOnly _connectionString As String
		Private ReadOnly _connectionStringForReporting As String
		Private ReadOnly _saltBytes As Byte()

		Public Sub New(ByVal userPrincipal As Security.ZalnevelPrincipal, ByVal connectionString As String, connectionStringForReporting As String, ByVal saltBytes As Byte())
			_userPrincipal = userPrincipal
			_connectionString = connectionString
			_connectionStringForReporting = connectionStringForReporting
			_saltBytes = saltBytes
		End Sub

		Public ReadOnly Property UserPrincipal As Security.ZalnevelPrincipal
			Get
				Return _userPrincipal
			End Get
		End Property

		Public ReadOnly Property ConnectionString As String
			Get
				Return _connectionString
			End Get
		End Property

		Public ReadOnly Property ConnectionStringForReporting As String
			Get
				Return _connectionStringForReporting
			End Get
		End Property

		Public ReadOnly Property SaltBytes As Byte()
			Get
				Return _saltBytes
			End Get
		End Property

	End Class
End Namespace
