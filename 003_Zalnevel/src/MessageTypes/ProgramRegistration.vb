' Tracks when a program must next register and when registration becomes forced, plus a warning
' flag and a forced flag. The dated constructor and BumpNextRegistrationDate share one path: each
' call moves both dates forward from the server's date and clears both flags.
Namespace MessageTypes
	<Serializable()> Public Class ProgramRegistration

		Private _primaryRegistration As Boolean = True

		Private _nextRegistrationDate As DateTime
		Private _forcedRegistrationDate As DateTime

		Private _warnRegistration As Boolean = False
		Private _forceRegistration As Boolean = False

		''' <summary>
		''' With no server date, both dates are DateTime.MaxValue, which puts registration out of
		''' reach until BumpNextRegistrationDate is called.
		''' </summary>
		Public Sub New()
			_forcedRegistrationDate = DateTime.MaxValue
			_nextRegistrationDate = DateTime.MaxValue
		End Sub

		Public Sub New(ByVal serverDate As DateTime, ByVal isPrimary As Boolean)
			_primaryRegistration = isPrimary
			' Setting the next date one day before serverDate makes the bump start from that day.
			' For a primary registration on server day D, next becomes D+89 and forced becomes
			' D+96.
			_nextRegistrationDate = serverDate.AddDays(-1)
			BumpNextRegistrationDate(serverDate)
		End Sub

		Public Property IsPrimaryRegistration As Boolean
			Get
				Return _primaryRegistration
			End Get
			Set(ByVal value As Boolean)
				_primaryRegistration = value
			End Set
		End Property

		Public Property NextRegistrationDate As DateTime
			Get
				Return _nextRegistrationDate
			End Get
			Set(ByVal value As DateTime)
				_nextRegistrationDate = value
			End Set
		End Property

		Public Property ForcedRegistrationDate As DateTime
			Get
				Return _forcedRegistrationDate
			End Get
			Set(ByVal value As DateTime)
				_forcedRegistrationDate = value
			End Set
		End Property

		Public Property RegistrationWarning As Boolean
			Get
				Return _warnRegistration
			End Get
			Set(ByVal value As Boolean)
				_warnRegistration = value
			End Set
		End Property

		Public Property RegistrationForced As Boolean
			Get
				Return _forceRegistration
			End Get
			Set(ByVal value As Boolean)
				_forceRegistration = value
			End Set
		End Property

		''' <summary>
		''' Starts from the earlier of the stored next date and serverDate, so an early call does
		''' not stack periods. For a primary registration on server day D, a next date of D+30 gives
		''' D+90, and an overdue next date of D-5 gives D+85. The forced date is set seven days
		''' after the new next date.
		''' </summary>
		Public Sub BumpNextRegistrationDate(ByVal serverDate As DateTime)
			Dim isPrimary As Boolean = True

			Dim startingDate As DateTime = _nextRegistrationDate
			If startingDate > serverDate Then
				startingDate = serverDate
			End If

			Dim span As New TimeSpan
			' Case isPrimary compares against True, so a primary registration gets 90 days and any
			' other gets 365.
			Select Case _primaryRegistration
				Case isPrimary
					span = New TimeSpan(90, 0, 0, 0)
				Case Else
					span = New TimeSpan(365, 0, 0, 0)
			End Select

			Dim proposedDate As DateTime = startingDate + span
			If proposedDate.Subtract(serverDate) > span Then
				Throw New InvalidOperationException("Proposed registration date is too far out")
			End If

			_nextRegistrationDate = proposedDate
			_forcedRegistrationDate = proposedDate.AddDays(7)
			_forceRegistration = False
			_warnRegistration = False

		End Sub
	End Class
End Namespace
