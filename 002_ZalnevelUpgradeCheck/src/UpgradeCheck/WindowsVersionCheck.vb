' Decides whether the running Windows meets a minimum version. The minimum is chosen by major
' version, and for build 9200 it also depends on the product type reported by GetVersionEx. The
' constructor takes the OperatingSystem and the native version struct, usually from
' GetOsVersionInfoEx, and records the OS version string and its version as the only installed
' entry. CheckVersion picks the minimum, then requires both the NT platform and a version at or
' above that minimum.
Imports System.Runtime.InteropServices

Namespace UpgradeCheck

	Public Class WindowsVersionCheck
		Inherits VersionCheckRuleBase

		Private ReadOnly osToCheck As OperatingSystem
		Private ReadOnly osVersionInfo As OSVERSIONINFOEX

#Region "Win7 / Win2008 R2"
		''' <summary>
		''' These constants are compared against OSVERSIONINFOEX.wProductType.
		''' </summary>
		Public Const VER_NT_WORKSTATION As Byte = 1
		' Win7/Win8/Win10
		Public Const VER_NT_SERVER As Byte = &H3
		' Win2008R2/Win2012/Win2012R2

		<DllImport("kernel32.dll", EntryPoint:="GetVersionEx")>
		Private Shared Function GetVersionEx(<MarshalAs(UnmanagedType.Struct)> ByRef lpVersionInfo As OSVERSIONINFOEX) _
		   As Boolean
		End Function
#End Region

		Public Sub New(os As OperatingSystem, osVersionInfo As OSVERSIONINFOEX)
			' The base minimum of 6.1.7601 applies only when the major version is neither 6 nor
			' 10.
			MyBase.New("6.1.7601", New Dictionary(Of String, Version) From {{os.VersionString, os.Version}})
			Me.osToCheck = os
			Me.osVersionInfo = osVersionInfo
		End Sub

		Public Overrides Function CheckVersion() As VersionCheckResult
			Dim result As VersionCheckResult
			If osToCheck.Version.Major = 6 Then
				result = CheckVersion_6()
			ElseIf osToCheck.Version.Major = 10 Then
				result = CheckVersion_10()
			Else
				result = New VersionCheckResult() With {.Name = GetFriendlyOperatingSystemName(), .MinimumRequiredVersion = Me.MinimumVersion}
			End If
			' For example, 6.2.9200 on a workstation gets a minimum of 6.3.9600 and fails, while
			' the same build on a server gets 6.2.9200 and passes.
			result.MeetsRequirement = osToCheck.Platform = PlatformID.Win32NT AndAlso osToCheck.Version >= result.MinimumRequiredVersion
			result.InstalledVersions = MyBase.InstalledVersions
			Return result
		End Function

		Public Function GetFriendlyOperatingSystemName() As String
			Dim cp As New Microsoft.VisualBasic.Devices.Computer()
			Return cp.Info.OSFullName.Replace("Microsoft ", String.Empty)
		End Function

		Private Function CheckVersion_6() As VersionCheckResult
			Dim v As New Version(6, 1, 7601)

			' A minor version above 1 means 6.2 or later within major 6.
			If osToCheck.Version.Minor > 1 Then  'Win8 - Win10
				v = New Version(6, 3, 9600)
				' If GetVersionEx failed, the struct is all zero, so the product type does not
				' match workstation and this branch is taken.
				If osToCheck.Version.Build = 9200 AndAlso Not (osVersionInfo.wProductType = VER_NT_WORKSTATION) Then
					v = New Version(6, 2, 9200)
				End If
			End If

			Return New VersionCheckResult() With {.Name = GetFriendlyOperatingSystemName(), .MinimumRequiredVersion = v}
		End Function

		Private Function CheckVersion_10() As VersionCheckResult
			Return New VersionCheckResult() With {.Name = GetFriendlyOperatingSystemName(), .MinimumRequiredVersion = New Version(10, 0, 14393)}
		End Function

		Public Shared Function GetOsVersionInfoEx() As OSVERSIONINFOEX
			Dim osVersionInfo As New OSVERSIONINFOEX()
			' GetVersionEx needs the size field set before the call so it knows which structure
			' layout it is filling.
			osVersionInfo.dwOSVersionInfoSize = Marshal.SizeOf(GetType(OSVERSIONINFOEX))
			If GetVersionEx(osVersionInfo) Then
				Return osVersionInfo
			Else
				Return Nothing
			End If
		End Function

	End Class

	''' <summary>
	''' The sequential layout and the per-field marshaling keep the native field order and widths,
	''' with a fixed 128-character service-pack string.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)>
	Public Structure OSVERSIONINFOEX
		<MarshalAs(UnmanagedType.U4)>
		Public dwOSVersionInfoSize As Integer
		<MarshalAs(UnmanagedType.U4)>
		Public dwMajorVersion As Integer
		<MarshalAs(UnmanagedType.U4)>
		Public dwMinorVersion As Integer
		<MarshalAs(UnmanagedType.U4)>
		Public dwBuildNumber As Integer
		<MarshalAs(UnmanagedType.U4)>
		Public dwPlatformId As Integer
		<MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
		Public szCSDVersion As Char()
		<MarshalAs(UnmanagedType.U2)>
		Public wServicePackMajor As Short
		<MarshalAs(UnmanagedType.U2)>
		Public wServicePackMinor As Short
		<MarshalAs(UnmanagedType.U2)>
		Public wSuiteMask As Short
		Public wProductType As Byte
		Public wReserved As Byte
	End Structure
End Namespace
