' Builds a user identity from a ZalnevelIdentityUserInfo, choosing the account type and holding a
' non-zero token. It serializes itself by hand: GetObjectData writes named values and the
' deserialization constructor reads the same names back, so the two lists must change together.
' ZalnevelPrincipal wraps the identity, and the principal cache keys it by Token.
Imports System.Security.Principal
Imports System.Runtime.Serialization

Namespace Security

	<Serializable()> Public Class ZalnevelIdentity
		Implements IZalnevelIdentity
		Implements ISerializable

		''' <summary>
		''' Called by the runtime during deserialization. Each key must match one written in
		''' GetObjectData, or the read throws. NameLastFirst is not among the keys, so after a round
		''' trip it returns Nothing.
		''' </summary>
		Public Sub New(info As SerializationInfo, context As StreamingContext)
			_token = CType(info.GetValue("m_userToken", GetType(IntPtr)), IntPtr)
			_name = info.GetString("m_name")
			_accountType = CType(info.GetInt32("m_acctType"), ZalnevelAccountType)
			_authenticated = info.GetBoolean("m_isAuthenticated")
			_zalnevelUserId = info.GetInt32("m_zalnevelUserId")
			_personId = info.GetInt32("m_personId")
			_initials = info.GetString("m_initials")
			_identifier = info.GetString("m_identifier")
			_userGroupTId = info.GetInt32("m_userGroupTId")
			_passwordLastChanged = info.GetDateTime("m_passwordLastChanged")
		End Sub

		''' <summary>
		''' IntPtr.Zero marks a token that SetToken refuses.
		''' </summary>
		Private Shared ReadOnly InvalidZalnevelId As IntPtr = IntPtr.Zero

		Private _token As IntPtr
		Private _accountType As ZalnevelAccountType

		Private _zalnevelUserId As Integer
		Private _personId As Integer

		Private _authenticated As Boolean
		Private _name As String
		Private _nameLastFirst As String
		Private _initials As String
		Private _identifier As String
		Private _userGroupTId As Integer
		Private _passwordLastChanged As DateTime

		Public Sub New(ByVal userLoggingOn As ZalnevelIdentityUserInfo, ByVal userToken As IntPtr, ByVal systemAdminGroupId As Integer)
			' With no user info the identity is unauthenticated, its token stays IntPtr.Zero and
			' SetToken is skipped, so the zero token raises no exception.
			If userLoggingOn Is Nothing Then
				_authenticated = False
				_name = Nothing
				_initials = Nothing
				Return
			End If

			_name = GetFullName(userLoggingOn.FirstName, userLoggingOn.LastName, userLoggingOn.MiddleInit)
			_nameLastFirst = userLoggingOn.NameLastFirst
			_initials = userLoggingOn.Initials
			_personId = userLoggingOn.PersonId
			_zalnevelUserId = userLoggingOn.ZalneVelUserId
			_identifier = userLoggingOn.Identifier
			_userGroupTId = userLoggingOn.UserGroupTId
			_passwordLastChanged = userLoggingOn.PasswordLastChanged

			' A user counts as system administrator when the group id equals the id passed in or
			' the user id is -1. For example, group 5 with systemAdminGroupId 5 gives
			' SystemAdministrator, while group 4 with user id 12 gives Normal.
			If _userGroupTId = systemAdminGroupId OrElse userLoggingOn.ZalneVelUserId = -1 Then
				_accountType = ZalnevelAccountType.SystemAdministrator
			Else
				_accountType = ZalnevelAccountType.Normal
			End If

			_authenticated = True

			' Runs last, after every field is set. A zero token throws ArgumentException, so the
			' constructor fails and no identity is returned.
			SetToken(userToken)
		End Sub

		''' <summary>
		''' Joins the names with single spaces: first "A", middle "C" and last "B" give "A C B", and
		''' an empty or Nothing middle gives "A B". The &amp; operator treats a Nothing first or
		''' last name as empty, which leaves a stray space.
		''' </summary>
		Private Function GetFullName(ByVal first As String, ByVal last As String, ByVal middle As String) As String
			If String.IsNullOrEmpty(middle) Then
				Return first & " " & last
			End If

			Return first & " " & middle & " " & last
		End Function

		Public ReadOnly Property AuthenticationType() As String Implements IIdentity.AuthenticationType
			Get
				Return "Zalnevel"
			End Get
		End Property

		Public ReadOnly Property IsAuthenticated() As Boolean Implements IIdentity.IsAuthenticated
			Get
				Return _authenticated
			End Get
		End Property

		Public ReadOnly Property Name() As String Implements IIdentity.Name
			Get
				Return _name
			End Get
		End Property

		Public ReadOnly Property NameLastFirst() As String
			Get
				Return _nameLastFirst
			End Get
		End Property

		Public ReadOnly Property PersonId() As Integer Implements IZalnevelIdentity.PersonId
			Get
				Return _personId
			End Get
		End Property

		Public ReadOnly Property ZalnevelUserId() As Integer Implements IZalnevelIdentity.ZalnevelUserId
			Get
				Return _zalnevelUserId
			End Get
		End Property

		Public ReadOnly Property Token As IntPtr Implements IZalnevelIdentity.Token
			Get
				Return _token
			End Get
		End Property

		Public ReadOnly Property AccountType As ZalnevelAccountType Implements IZalnevelIdentity.AccountType
			Get
				Return _accountType
			End Get
		End Property

		Public ReadOnly Property Initials() As String Implements IZalnevelIdentity.Initials
			Get
				Return _initials
			End Get
		End Property

		Public ReadOnly Property Identifier() As String Implements IZalnevelIdentity.Identifier
			Get
				Return _identifier
			End Get
		End Property

		Public ReadOnly Property UserGroupTId As Integer Implements IZalnevelIdentity.UserGroupTId
			Get
				Return _userGroupTId
			End Get
		End Property

		Public ReadOnly Property PasswordLastChanged As System.DateTime Implements IZalnevelIdentity.PasswordLastChanged
			Get
				Return _passwordLastChanged
			End Get
		End Property

		''' <summary>
		''' Private, and reached only through ISerializable. The account type is stored as an
		''' Integer and cast back when read.
		''' </summary>
		Private Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
			info.AddValue("m_userToken", _token)
			info.AddValue("m_name", _name)
			info.AddValue("m_acctType", CType(_accountType, Integer))
			info.AddValue("m_isAuthenticated", _authenticated)
			info.AddValue("m_zalnevelUserId", _zalnevelUserId)
			info.AddValue("m_personId", _personId)
			info.AddValue("m_initials", _initials)
			info.AddValue("m_identifier", _identifier)
			info.AddValue("m_userGroupTId", _userGroupTId)
			info.AddValue("m_passwordLastChanged", _passwordLastChanged)
		End Sub

		Private Sub SetToken(ByVal token As IntPtr)
			If token = InvalidZalnevelId Then Throw New ArgumentException("Invalid token")
			_token = token
		End Sub

	End Class
End Namespace
