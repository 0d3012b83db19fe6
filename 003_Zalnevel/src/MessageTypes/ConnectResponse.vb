' Carries a connect reply: the program license and registration passed to a constructor, an
' optional client external address as raw bytes, and a banner string that callers assign after
' construction, since neither constructor sets it.
Namespace MessageTypes
	<Serializable()> Public Class ConnectResponse

		Private _zalnevelLicense As ProgramLicense
		Private _zalnevelRegistration As ProgramRegistration

		''' <summary>
		''' Marked as added in version 2 so that older streams lacking it still deserialize. Field
		''' initializers do not run during deserialization, so in that case it is Nothing rather
		''' than empty.
		''' </summary>
		<System.Runtime.Serialization.OptionalField(VersionAdded:=2)> Private _clientExternalAddress() As Byte = New Byte() {}

		Public ServerBanner As String

		Public Sub New(ByVal zalnevelLicense As ProgramLicense, ByVal zalnevelRegistration As ProgramRegistration)
			_zalnevelLicense = zalnevelLicense
			_zalnevelRegistration = zalnevelRegistration
		End Sub

		Public Sub New(ByVal zalnevelLicense As ProgramLicense, ByVal zalnevelRegistration As ProgramRegistration, ByVal clientExternalAddress() As Byte)
			_zalnevelLicense = zalnevelLicense
			_zalnevelRegistration = zalnevelRegistration
			_clientExternalAddress = clientExternalAddress
		End Sub

		Public ReadOnly Property ZalnevelLicense As ProgramLicense
			Get
				Return _zalnevelLicense
			End Get
		End Property

		Public ReadOnly Property ZalnevelRegistration As ProgramRegistration
			Get
				Return _zalnevelRegistration
			End Get
		End Property

		Public ReadOnly Property ClientExternalAddress As Byte()
			Get
				Return _clientExternalAddress
			End Get
		End Property

	End Class
End Namespace
