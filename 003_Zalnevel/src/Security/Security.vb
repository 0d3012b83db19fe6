' Keeps a process-wide cache from identity tokens to ZalnevelPrincipal objects. The
' ZalnevelPrincipal constructor fills it through CachePrincipal, GetTokenName reads a cached
' principal's identity name, and ClearToken removes an entry. GetCurrentToken reads the Windows
' token of the current process user and does not touch the cache.
Imports System.Security.Principal

Namespace Security
	Public Class Security

		Private Shared _cachedPrincipals As New Dictionary(Of IntPtr, Zalnevel.Security.ZalnevelPrincipal)

		Public Shared Sub ClearToken(ByVal token As IntPtr)
			' A zero token is ignored here, so this method cannot remove an entry cached under
			' IntPtr.Zero.
			If (token <> IntPtr.Zero) Then
				If _cachedPrincipals.ContainsKey(token) Then
					_cachedPrincipals.Remove(token)
				End If
			End If
		End Sub

		Public Shared Function GetCurrentToken() As IntPtr
			Dim idPrincipal As WindowsPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent())
			Dim userIdentity As WindowsIdentity = CType(idPrincipal.Identity, WindowsIdentity)
			Return userIdentity.Token
		End Function

		Public Shared Function GetTokenName(ByVal token As IntPtr) As String
			If _cachedPrincipals.ContainsKey(token) Then
				Return _cachedPrincipals(token).Identity.Name
			End If

			' An unknown token gives Nothing rather than throwing.
			Return Nothing
		End Function

		Public Shared Sub CachePrincipal(principal As ZalnevelPrincipal)
			' The identity must be a ZalnevelIdentity, or CType throws InvalidCastException.
			Dim token As IntPtr = CType(principal.Identity, ZalnevelIdentity).Token
			' A later principal with the same token replaces the earlier one.
			If _cachedPrincipals.ContainsKey(token) Then
				_cachedPrincipals(token) = principal
			Else
				_cachedPrincipals.Add(token, principal)
			End If
		End Sub

	End Class
End Namespace
