' Describes one module's license as a token type with counts of two kinds of token. Each count is
' an unsigned 16-bit value from 0 to 65535.
Namespace MessageTypes
	<Serializable()> Public Class ModuleLicense

		Private ReadOnly _moduleDescriptor As String
		Private ReadOnly _tokenType As ModuleTokenType
		Private ReadOnly _miniTokens As UInt16
		Private ReadOnly _fullTokens As UInt16

		Public Sub New(ByVal tokenType As ModuleTokenType, ByVal miniTokens As UInt16, ByVal fullTokens As UInt16)
			_tokenType = tokenType
			' The "G" format gives the enum member's name, or the plain number when the value
			' matches no member. The descriptor is fixed at construction.
			_moduleDescriptor = tokenType.ToString("G")
			_miniTokens = miniTokens
			_fullTokens = fullTokens
		End Sub

		Public ReadOnly Property ModuleDescriptor As String
			Get
				Return _moduleDescriptor
			End Get
		End Property

		Public ReadOnly Property TokenType As ModuleTokenType
			Get
				Return _tokenType
			End Get
		End Property

		Public ReadOnly Property MiniTokens As UInt16
			Get
				Return _miniTokens
			End Get
		End Property

		Public ReadOnly Property FullTokens As UInt16
			Get
				Return _fullTokens
			End Get
		End Property

	End Class
End Namespace
