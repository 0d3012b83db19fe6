' Holds one logged-on session's details for transfer: user, person and group ids, names,
' lock-screen text, machine and network end point, school id, and ping statistics. Every property
' is a plain get and set with no checks, so callers must keep the ping values consistent with each
' other. System.Net is imported for the EndPoint type.
Imports System.Net
Namespace MessageTypes
	<Serializable()> Public NotInheritable Class LoggedOnUser

		Private _zalnevelUserId As Integer
		Private _personId As Integer
		Private _fullName As String
		Private _identifier As String
		Private _userGroupTId As Integer
		''' <summary>
		''' Stored as a TimeSpan, so it is a length of time and carries no date of its own.
		''' </summary>
		Private _loggedOn As TimeSpan
		Private _lockedScreen As String
		Private _loggedOnUsername As String
		Private _machineName As String
		''' <summary>
		''' Typed as the abstract EndPoint, so any subclass can be stored. Readers must cast it to
		''' the concrete type, such as IPEndPoint, to get an address or port.
		''' </summary>
		Private _clientEndPoint As EndPoint
		Private _schoolId As Integer

		''' <summary>
		''' Each ping statistic starts at Double.MinValue, and the sample time below starts at
		''' DateTime.MinValue. A reader can test for these values to tell that nothing has been
		''' stored yet.
		''' </summary>
		Private _minimumPing As Double = Double.MinValue
		Private _maximumPing As Double = Double.MinValue
		Private _averagePing As Double = Double.MinValue
		Private _recentPing As Double = Double.MinValue
		Private _recentPingUtcTime As DateTime = DateTime.MinValue

#Region " Accessors "
		Public Property ZalnevelUserId As Integer
			Get
				Return _zalnevelUserId
			End Get
			Set(value As Integer)
				_zalnevelUserId = value
			End Set
		End Property

		Public Property PersonId As Integer
			Get
				Return _personId
			End Get
			Set(value As Integer)
				_personId = value
			End Set
		End Property

		Public Property FullName As String
			Get
				Return _fullName
			End Get
			Set(value As String)
				_fullName = value
			End Set
		End Property

		Public Property Identifier As String
			Get
				Return _identifier
			End Get
			Set(value As String)
				_identifier = value
			End Set
		End Property

		Public Property UserGroupTId As Integer
			Get
				Return _userGroupTId
			End Get
			Set(value As Integer)
				_userGroupTId = value
			End Set
		End Property

		Public Property LoggedOn As TimeSpan
			Get
				Return _loggedOn
			End Get
			Set(value As TimeSpan)
				_loggedOn = value
			End Set
		End Property

		Public Property LockedScreen As String
			Get
				Return _lockedScreen
			End Get
			Set(value As String)
				_lockedScreen = value
			End Set
		End Property

		Public Property LoggedOnUsername As String
			Get
				Return _loggedOnUsername
			End Get
			Set(value As String)
				_loggedOnUsername = value
			End Set
		End Property

		Public Property MachineName As String
			Get
				Return _machineName
			End Get
			Set(value As String)
				_machineName = value
			End Set
		End Property

		Public Property ClientEndPoint As EndPoint
			Get
				Return _clientEndPoint
			End Get
			Set(value As EndPoint)
				_clientEndPoint = value
			End Set
		End Property

		Public Property SchoolId As Integer
			Get
				Return _schoolId
			End Get
			Set(value As Integer)
				_schoolId = value
			End Set
		End Property

		Public Property MinimumPing As Double
			Get
				Return _minimumPing
			End Get
			Set(value As Double)
				_minimumPing = value
			End Set
		End Property

		Public Property MaximumPing As Double
			Get
				Return _maximumPing
			End Get
			Set(value As Double)
				_maximumPing = value
			End Set
		End Property

		Public Property AveragePing As Double
			Get
				Return _averagePing
			End Get
			Set(value As Double)
				_averagePing = value
			End Set
		End Property

		''' <summary>
		''' The property names differ from their backing fields: MostRecentPing and
		''' MostRecentPingUtcTime read and write _recentPing and _recentPingUtcTime.
		''' </summary>
		Public Property MostRecentPing As Double
			Get
				Return _recentPing
			End Get
			Set(value As Double)
				_recentPing = value
			End Set
		End Property

		''' <summary>
		''' The setter stores the DateTime as given without converting its Kind, so any UTC
		''' conversion is the caller's job.
		''' </summary>
		Public Property MostRecentPingUtcTime As DateTime
			Get
				Return _recentPingUtcTime
			End Get
			Set(value As DateTime)
				_recentPingUtcTime = value
			End Set
		End Property

#End Region

	End Class
End Namespace
