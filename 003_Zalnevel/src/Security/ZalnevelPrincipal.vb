' Wraps a ZalnevelIdentity as an IPrincipal, and on normal construction registers itself in the
' Security cache. Serialization writes just the identity under m_identity and reads it back, and
' the deserialization path does not add the principal to the cache.
Imports System.Security.Principal
Imports System.Runtime.Serialization

Namespace Security

	<Serializable()>
	Public Class ZalnevelPrincipal
		Implements IPrincipal
		Implements ISerializable

		Public Sub New(info As SerializationInfo, context As StreamingContext)
			_identityValue = CType(info.GetValue("m_identity", GetType(ZalnevelIdentity)), ZalnevelIdentity)
		End Sub

		Public Sub New(zalnevelUserIdentity As ZalnevelIdentity)
			If zalnevelUserIdentity Is Nothing Then
				Throw New ArgumentNullException("zalnevelUserIdentity")
			End If
			_identityValue = zalnevelUserIdentity
			' Must come after the assignment above, because CachePrincipal reads Identity to get
			' the token key. An identity built without user info has token zero, so its principal
			' is cached under IntPtr.Zero.
			Security.CachePrincipal(Me)
		End Sub

		Public ReadOnly Property Identity() As IIdentity Implements IPrincipal.Identity
			Get
				Return _identityValue
			End Get
		End Property

		Public Function IsInRole(ByVal role As String) As Boolean Implements IPrincipal.IsInRole
			Return False
		End Function

		Public Function IsInRole(ByVal role As ZalnevelBuiltInRole) As Boolean
			' Goes to the private Integer overload, which maps the two built-in roles to names and
			' passes those names to the string overload.
			Return IsInRole(CInt(role))
		End Function

		Private Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
			info.AddValue("m_identity", _identityValue)
		End Sub

		''' <summary>
		''' Only the two built-in roles map to a name, and every other value gives False.
		''' </summary>
		Private Function IsInRole(ByVal roleId As Integer) As Boolean
			Dim name As String = Nothing
			Select Case CType(roleId, ZalnevelBuiltInRole)
				Case ZalnevelBuiltInRole.SystemAdministrator
					name = "System Supervisor"

				Case ZalnevelBuiltInRole.Backdoor
					name = "System Backdoor"

				Case Else
					Return False
			End Select

			Return IsInRole(name)
		End Function

		''' <summary>
		''' Because the class implements ISerializable, the runtime uses GetObjectData and the
		''' deserialization constructor, so the identity still travels despite NonSerialized.
		''' </summary>
		<NonSerialized()> Private _identityValue As ZalnevelIdentity
		<NonSerialized()> Private _roles() As String
	End Class
End Namespace
