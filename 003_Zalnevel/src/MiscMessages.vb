''' <summary>
''' Holds the transfer types for password reset, school licensing, security questions and relogin
''' results. PasswordResetInfo masks its contact value for display. SchoolLicense carries a school's
''' license type with a checked flag and a locked flag for each of nine modules, while
''' SavedSchoolToken and SchoolChangedResponse carry the same nine choices in compact and read-only
''' form, and the second can be built from the first. Most of these types are Serializable, and
''' their collection members are untyped ArrayLists whose contents the code here does not constrain.
''' </summary>
<Serializable()> Public Class PasswordResetInfo

#Region "Instance Variables"

	Private _ZalnevelUserId As Integer
	Private _Value As String
	Private _LastUpdated As DateTime
	Private _DaysSinceUpdate As Integer
	Private _ResetContactId As Integer

#End Region

#Region "Accessors"

	Public Property ZalnevelUserId As Integer
		Get
			Return _ZalnevelUserId
		End Get
		Set(value As Integer)
			_ZalnevelUserId = value
		End Set
	End Property

	Public Property Value As String
		Get
			Return _Value
		End Get
		Set(value As String)
			_Value = value
		End Set
	End Property

	Public Property LastUpdated As DateTime
		Get
			Return _LastUpdated
		End Get
		Set(value As DateTime)
			_LastUpdated = value
		End Set
	End Property

	Public Property DaysSinceUpdate As Integer
		Get
			Return _DaysSinceUpdate
		End Get
		Set(value As Integer)
			_DaysSinceUpdate = value
		End Set
	End Property

	Public Property ResetContactId As Integer
		Get
			Return _ResetContactId
		End Get
		Set(value As Integer)
			_ResetContactId = value
		End Set
	End Property

	''' <summary>
	''' Masks Value for showing to a user, and Value must be set because Contains throws on Nothing.
	''' A value containing "@" keeps everything from the first "@" onward intact. A value that VB's
	''' IsNumeric accepts keeps only its last four characters, and anything else gives an empty
	''' string.
	''' </summary>
	Public ReadOnly Property Display As String
		Get
			If Value.Contains("@") Then
				' IndexOf finds the first "@", so the suffix holds it and any later ones. A value
				' that starts with "@" has an empty prefix and is shown as the suffix alone.
				Dim suffix As String = Value.Substring(Value.IndexOf("@"))
				Dim prefix As String = Value.Substring(0, Value.IndexOf("@"))
				' The number of leading characters left visible: 3, or 1 when the part before the
				' "@" is under six characters.
				Dim visibleCharacters As Integer = 3
				If prefix.Length < 6 Then visibleCharacters = 1
				' PadRight fills the prefix back to its own length with asterisks. An
				' eight-character prefix shows 3 characters and 5 asterisks, a four-character
				' prefix shows 1 character and 3 asterisks, and an empty prefix shows nothing.
				Return $"{Left(prefix, visibleCharacters).PadRight(prefix.Length, "*"c)}{suffix}"
			ElseIf IsNumeric(Value) Then
				' Right returns the whole string when it is shorter than four characters, so a
				' two-digit value shows as the fixed mask followed by both digits.
				Return $"***-***-{Right(Value, 4)}"
			Else
				Return String.Empty
			End If
		End Get
	End Property

#End Region

End Class

Namespace MessageTypes
	''' <summary>
	''' Stores a school's chosen license type and nine module flags as public fields.
	''' SchoolChangedResponse can be built from it.
	''' </summary>
	<Serializable()> Public Class SavedSchoolToken
		Public SchoolId As Integer
		Public LicenseType As ProgramType
		Public CheckedFD, CheckedFA, CheckedAG, CheckedMT, CheckedAT, CheckedED, CheckedPR, CheckedEL, CheckedAM As Boolean
	End Class

	''' <summary>
	''' An immutable answer to a school change, holding a license type and nine module flags. These
	''' can be set only through a constructor because every field is ReadOnly, and as a structure
	''' its default value has every flag False.
	''' </summary>
	<Serializable()> Public Structure SchoolChangedResponse

		Private ReadOnly _licenseType As ProgramType
		Private ReadOnly _licensedForFD As Boolean
		Private ReadOnly _licensedForFA As Boolean
		Private ReadOnly _licensedForAG As Boolean
		Private ReadOnly _licensedForMT As Boolean
		Private ReadOnly _licensedForAT As Boolean
		Private ReadOnly _licensedForED As Boolean
		Private ReadOnly _licensedForPR As Boolean
		Private ReadOnly _licensedForEL As Boolean
		Private ReadOnly _licensedForAM As Boolean

		Public Sub New(ByVal licenseType As ProgramType, ByVal licensedForFD As Boolean, ByVal licensedForFA As Boolean, ByVal licensedForAG As Boolean, ByVal licensedForMT As Boolean, ByVal licensedForAT As Boolean,
					   ByVal licensedForED As Boolean, ByVal licensedForPR As Boolean, ByVal licensedForEL As Boolean, ByVal licensedForAM As Boolean)
			_licenseType = licenseType
			_licensedForFD = licensedForFD
			_licensedForFA = licensedForFA
			_licensedForAG = licensedForAG
			_licensedForMT = licensedForMT
			_licensedForAT = licensedForAT
			_licensedForED = licensedForED
			_licensedForPR = licensedForPR
			_licensedForEL = licensedForEL
			_licensedForAM = licensedForAM
		End Sub

		''' <summary>
		''' Copies the token's license type and nine flags, by name, into the main constructor.
		''' SchoolId is not carried over, and a Nothing token throws when its fields are read.
		''' </summary>
		Public Sub New(savedToken As SavedSchoolToken)
			Me.New(savedToken.LicenseType, savedToken.CheckedFD, savedToken.CheckedFA, savedToken.CheckedAG, savedToken.CheckedMT, savedToken.CheckedAT, savedToken.CheckedED, savedToken.CheckedPR, savedToken.CheckedEL, savedToken.CheckedAM)
		End Sub

		Public ReadOnly Property LicenseType As ProgramType
			Get
				Return _licenseType
			End Get
		End Property

		''' <summary>
		''' Each long-named property returns one two-letter field: LicensedForFamilyData returns
		''' _licensedForFD, and so on down to LicensedForActivityManager, which returns
		''' _licensedForAM.
		''' </summary>
		Public ReadOnly Property LicensedForFamilyData As Boolean
			Get
				Return _licensedForFD
			End Get
		End Property

		Public ReadOnly Property LicensedForFamilyAccounting As Boolean
			Get
				Return _licensedForFA
			End Get
		End Property

		Public ReadOnly Property LicensedForAgencyAccounting As Boolean
			Get
				Return _licensedForAG
			End Get
		End Property

		Public ReadOnly Property LicensedForMealTracker As Boolean
			Get
				Return _licensedForMT
			End Get
		End Property

		Public ReadOnly Property LicensedForAttendanceTracker As Boolean
			Get
				Return _licensedForAT
			End Get
		End Property

		Public ReadOnly Property LicensedForEmployeeData As Boolean
			Get
				Return _licensedForED
			End Get
		End Property

		Public ReadOnly Property LicensedForPayroll As Boolean
			Get
				Return _licensedForPR
			End Get
		End Property

		Public ReadOnly Property LicensedForExpensesAndLedger As Boolean
			Get
				Return _licensedForEL
			End Get
		End Property

		Public ReadOnly Property LicensedForActivityManager As Boolean
			Get
				Return _licensedForAM
			End Get
		End Property

	End Structure

	''' <summary>
	''' A school's license choices: a fixed id and names, a settable license type, and for each of
	''' nine modules a checked flag beside a locked flag. Because this is a structure, a value taken
	''' from a collection is a copy, so setters change only that copy until it is stored back.
	''' </summary>
	<Serializable()> Public Structure SchoolLicense

		''' <summary>
		''' The locked fields are Friend, so code in the same assembly can set them directly as well
		''' as through the public properties. The checked fields are Private and can be reached only
		''' through properties.
		''' </summary>
		Friend _lockedLicenseType As Boolean
		Friend _lockedFD As Boolean
		Friend _lockedFA As Boolean
		Friend _lockedAG As Boolean
		Friend _lockedMT As Boolean
		Friend _lockedAT As Boolean
		Friend _lockedED As Boolean
		Friend _lockedPR As Boolean
		Friend _lockedEL As Boolean
		Friend _lockedAM As Boolean

		Private ReadOnly _regionName As String
		Private ReadOnly _schoolId As Integer
		Private ReadOnly _schoolName As String

		Private _licenseType As ProgramType
		Private _checkedFD As Boolean
		Private _checkedFA As Boolean
		Private _checkedAG As Boolean
		Private _checkedMT As Boolean
		Private _checkedAT As Boolean
		Private _checkedED As Boolean
		Private _checkedPR As Boolean
		Private _checkedEL As Boolean
		Private _checkedAM As Boolean

		Public Sub New(ByVal schoolId As Integer, ByVal regionName As String, ByVal schoolName As String)
			' Both names must be non-empty, and an empty string is also rejected with
			' ArgumentNullException. The default parameterless value skips these checks and leaves
			' both names Nothing.
			If String.IsNullOrEmpty(regionName) Then
				Throw New ArgumentNullException("regionName")
			End If

			If String.IsNullOrEmpty(schoolName) Then
				Throw New ArgumentNullException("schoolName")
			End If

			_regionName = regionName
			_schoolId = schoolId
			_schoolName = schoolName
			' A school built here starts with license type None and every checked and locked flag
			' False.
			_licenseType = ProgramType.[None]
		End Sub

		Public ReadOnly Property RegionName As String
			Get
				Return _regionName
			End Get
		End Property

		Public ReadOnly Property SchoolID As Integer
			Get
				Return _schoolId
			End Get
		End Property

		Public ReadOnly Property SchoolName As String
			Get
				Return _schoolName
			End Get
		End Property

		Public Property LicenseType As ProgramType
			Get
				Return _licenseType
			End Get
			Set(value As ProgramType)
				_licenseType = value
			End Set
		End Property

		Public Property LockedLicenseType As Boolean
			Get
				Return _lockedLicenseType
			End Get
			Set(value As Boolean)
				_lockedLicenseType = value
			End Set
		End Property

		Public Property CheckedFD As Boolean
			Get
				Return _checkedFD
			End Get
			Set(value As Boolean)
				_checkedFD = value
			End Set
		End Property

		Public Property LockedFD As Boolean
			Get
				Return _lockedFD
			End Get
			Set(value As Boolean)
				_lockedFD = value
			End Set
		End Property

		Public Property CheckedFA As Boolean
			Get
				Return _checkedFA
			End Get
			Set(value As Boolean)
				_checkedFA = value
			End Set
		End Property

		Public Property LockedFA As Boolean
			Get
				Return _lockedFA
			End Get
			Set(value As Boolean)
				_lockedFA = value
			End Set
		End Property

		Public Property CheckedAG As Boolean
			Get
				Return _checkedAG
			End Get
			Set(value As Boolean)
				_checkedAG = value
			End Set
		End Property

		Public Property LockedAG As Boolean
			Get
				Return _lockedAG
			End Get
			Set(value As Boolean)
				_lockedAG = value
			End Set
		End Property

		Public Property CheckedMT As Boolean
			Get
				Return _checkedMT
			End Get
			Set(value As Boolean)
				_checkedMT = value
			End Set
		End Property

		Public Property LockedMT As Boolean
			Get
				Return _lockedMT
			End Get
			Set(value As Boolean)
				_lockedMT = value
			End Set
		End Property

		Public Property CheckedAT As Boolean
			Get
				Return _checkedAT
			End Get
			Set(value As Boolean)
				_checkedAT = value
			End Set
		End Property

		Public Property LockedAT As Boolean
			Get
				Return _lockedAT
			End Get
			Set(value As Boolean)
				_lockedAT = value
			End Set
		End Property

		Public Property CheckedAM As Boolean
			Get
				Return _checkedAM
			End Get
			Set(value As Boolean)
				_checkedAM = value
			End Set
		End Property

		Public Property LockedAM As Boolean
			Get
				Return _lockedAM
			End Get
			Set(value As Boolean)
				_lockedAM = value
			End Set
		End Property

		Public Property CheckedED As Boolean
			Get
				Return _checkedED
			End Get
			Set(value As Boolean)
				_checkedED = value
			End Set
		End Property

		Public Property LockedED As Boolean
			Get
				Return _lockedED
			End Get
			Set(value As Boolean)
				_lockedED = value
			End Set
		End Property

		Public Property CheckedPR As Boolean
			Get
				Return _checkedPR
			End Get
			Set(value As Boolean)
				_checkedPR = value
			End Set
		End Property

		Public Property LockedPR As Boolean
			Get
				Return _lockedPR
			End Get
			Set(value As Boolean)
				_lockedPR = value
			End Set
		End Property

		Public Property CheckedEL As Boolean
			Get
				Return _checkedEL
			End Get
			Set(value As Boolean)
				_checkedEL = value
			End Set
		End Property

		Public Property LockedEL As Boolean
			Get
				Return _lockedEL
			End Get
			Set(value As Boolean)
				_lockedEL = value
			End Set
		End Property

	End Structure

	<Serializable()> Public Class SchoolLicenseList

		Private _zalnevelLicense As ProgramLicense
		Private _licensedModules As ArrayList

		''' <summary>
		''' Created empty for each instance and filled by callers after construction. Because it is
		''' a public field, callers can also replace it.
		''' </summary>
		Public SchoolTokenList As New ArrayList

		''' <summary>
		''' Stores the given ArrayList itself, so later changes the caller makes to it show through
		''' LicensedModules.
		''' </summary>
		Public Sub New(ByVal zalnevelLicense As ProgramLicense, ByVal licensedModules As ArrayList)
			_zalnevelLicense = zalnevelLicense
			_licensedModules = licensedModules
		End Sub

		Public ReadOnly Property ZalnevelLicense As ProgramLicense
			Get
				Return _zalnevelLicense
			End Get
		End Property

		Public ReadOnly Property LicensedModules As ArrayList
			Get
				Return _licensedModules
			End Get
		End Property

	End Class

	''' <summary>
	''' Pairs a success flag with an error message, both fixed at construction. It has no
	''' Serializable attribute, so runtime serialization of it throws a SerializationException.
	''' </summary>
	Public Class ReLoginResponse

		Private ReadOnly _isSuccessful As Boolean
		Private ReadOnly _errorMessage As String

		Public Sub New(isSuccessful As Boolean, errorMessage As String)
			_isSuccessful = isSuccessful
			_errorMessage = errorMessage
		End Sub

		Public ReadOnly Property IsSuccessful As Boolean
			Get
				Return _isSuccessful
			End Get
		End Property

		Public ReadOnly Property ErrorMessage As String
			Get
				Return _errorMessage
			End Get
		End Property

	End Class

	''' <summary>
	''' Holds the list of questions and the list of answered ones as given, with no check that the
	''' two agree.
	''' </summary>
	<Serializable()> Public Class SecurityQuestionList
		Private ReadOnly _securityQuestions As ArrayList
		Private ReadOnly _answeredQuestionIDs As ArrayList

		Public Sub New(ByVal securityQuestions As ArrayList, ByVal answeredQuestions As ArrayList)
			_securityQuestions = securityQuestions
			_answeredQuestionIDs = answeredQuestions
		End Sub

		Public ReadOnly Property SecurityQuestions As ArrayList
			Get
				Return _securityQuestions
			End Get
		End Property

		Public ReadOnly Property AnsweredQuestions As ArrayList
			Get
				Return _answeredQuestionIDs
			End Get
		End Property

	End Class

	''' <summary>
	''' An immutable pair of question id and question text.
	''' </summary>
	<Serializable()> Public NotInheritable Class SecurityQuestion

		Private ReadOnly _questionId As Integer
		Private ReadOnly _questionText As String

		Public Sub New(ByVal questionId As Integer, ByVal questionText As String)
			_questionId = questionId
			_questionText = questionText
		End Sub

		Public ReadOnly Property QuestionId As Integer
			Get
				Return _questionId
			End Get
		End Property

		Public ReadOnly Property QuestionText As String
			Get
				Return _questionText
			End Get
		End Property

	End Class
End Namespace
