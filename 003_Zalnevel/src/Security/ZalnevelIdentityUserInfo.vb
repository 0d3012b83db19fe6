' A mutable bag of user details with plain get and set properties and no checks. Values that are
' never set keep their defaults, so an unset PasswordLastChanged is DateTime.MinValue and unset
' ids are 0.
Namespace Security
	''' <summary>
	''' Plain input for the ZalnevelIdentity constructor, which copies each field. It is not
	''' Serializable, so only the resulting identity travels. A ZalneVelUserId of -1 makes that
	''' identity a system administrator.
	''' </summary>
	Public Class ZalnevelIdentityUserInfo

#Region "Instance Variables"
		Private _ZalneVelUserId As Integer
		''' <summary>
		''' ZalnevelIdentity joins FirstName, LastName and MiddleInit into its Name. It copies
		''' NameLastFirst and Initials as given, with no check that they agree with those parts.
		''' </summary>
		Private _FirstName As String
		Private _LastName As String
		''' <summary>
		''' Leaving this empty or Nothing drops the middle part from the joined name.
		''' </summary>
		Private _MiddleInit As String
		Private _NameLastFirst As String
		Private _Initials As String
		Private _PersonId As Integer
		Private _Identifier As String
		''' <summary>
		''' ZalnevelIdentity compares this with its systemAdminGroupId argument to choose the
		''' account type.
		''' </summary>
		Private _UserGroupTId As Integer
		''' <summary>
		''' Copied straight into the identity and serialized with it.
		''' </summary>
		Private _PasswordLastChanged As DateTime
#End Region

#Region "Accessors"
		Public Property ZalneVelUserId As Integer
			Get
				Return _ZalneVelUserId
			End Get
			Set(value As Integer)
				_ZalneVelUserId = value
			End Set
		End Property

		Public Property FirstName As String
			Get
				Return _FirstName
			End Get
			Set(value As String)
				_FirstName = value
			End Set
		End Property

		Public Property LastName As String
			Get
				Return _LastName
			End Get
			Set(value As String)
				_LastName = value
			End Set
		End Property

		Public Property MiddleInit As String
			Get
				Return _MiddleInit
			End Get
			Set(value As String)
				_MiddleInit = value
			End Set
		End Property

		Public Property NameLastFirst As String
			Get
				Return _NameLastFirst
			End Get
			Set(value As String)
				_NameLastFirst = value
			End Set
		End Property

		Public Property Initials As String
			Get
				Return _Initials
			End Get
			Set(value As String)
				_Initials = value
			End Set
		End Property

		Public Property PersonId As Integer
			Get
				Return _PersonId
			End Get
			Set(value As Integer)
				_PersonId = value
			End Set
		End Property

		Public Property Identifier As String
			Get
				Return _Identifier
			End Get
			Set(value As String)
				_Identifier = value
			End Set
		End Property

		Public Property UserGroupTId As Integer
			Get
				Return _UserGroupTId
			End Get
			Set(value As Integer)
				_UserGroupTId = value
			End Set
		End Property

		Public Property PasswordLastChanged As DateTime
			Get
				Return _PasswordLastChanged
			End Get
			Set(value As DateTime)
				_PasswordLastChanged = value
			End Set
		End Property

#End Region

	End Class
End Namespace
