' Reads the .NET Framework setup keys under HKLM and turns them into a map from each "v..." key
' name to the highest version found there. Older frameworks are read from the Version value on the
' key itself. For 4.5 and later, the Release number on a child key is translated by
' GetSpecific45PlusVersion and its helpers into a version string.
Imports Microsoft.Win32

Namespace UpgradeCheck
Public Class DotNetVersionsFromRegistry
    ' from https://docs.microsoft.com/en-us/dotnet/framework/migration-guide/how-to-determine-which-versions-are-installed
    ' updated to include 4.6.1 and 4.7

    Private Const DotNetFramework45FirstRelease = 378389
    ''' <summary>
    ''' Release numbers at or above this value and below the 4.7 threshold count as 4.6.x; the three
    ''' constants split the range used by GetSpecific45PlusVersion.
    ''' </summary>
    Private Const DotNetFramework46FirstRelease = 393295
    Private Const DotNetFramework47FirstRelease = 460798

    ''' <summary>
    ''' Picks the family by testing the highest threshold first, then the sub-version inside it; for
    ''' example 461808 gives "4.7.2", 394254 gives "4.6.1", and anything below 378389 gives an empty
    ''' string, which callers treat as no match.
    ''' </summary>
    Public Shared Function GetSpecific45PlusVersion(ByVal releaseKey As Integer) As String
        If releaseKey >= DotNetFramework47FirstRelease Then
            Return GetSpecific47Version(releaseKey)
        ElseIf releaseKey >= DotNetFramework46FirstRelease Then
            Return GetSpecific46Version(releaseKey)
        ElseIf releaseKey >= DotNetFramework45FirstRelease Then
            Return GetSpecific45Version(releaseKey)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Each helper repeats its family's lower bound as its last test, so a value below it returns
    ''' an empty string.
    ''' </summary>
    Private Shared Function GetSpecific47Version(ByVal releaseKey As Integer) As String
        If releaseKey >= 461808 Then
            Return "4.7.2"
        ElseIf releaseKey >= 461308 Then
            Return "4.7.1"
        ElseIf releaseKey >= DotNetFramework47FirstRelease Then
            Return "4.7"
        Else
            Return String.Empty
        End If
    End Function

    Private Shared Function GetSpecific46Version(ByVal releaseKey As Integer) As String
        If releaseKey >= 394802 Then
            Return "4.6.2"
        ElseIf releaseKey >= 394254 Then
            Return "4.6.1"
        ElseIf releaseKey >= DotNetFramework46FirstRelease Then
            Return "4.6"
        Else
            Return String.Empty
        End If
    End Function

    Private Shared Function GetSpecific45Version(ByVal releaseKey As Integer) As String
        If releaseKey >= 379893 Then
            Return "4.5.2"
        ElseIf releaseKey >= 378675 Then
            Return "4.5.1"
        ElseIf releaseKey >= DotNetFramework45FirstRelease Then
            Return "4.5"
        Else
            Return String.Empty
        End If
    End Function

    Public Shared Function GetInstalledVersions() As Dictionary(Of String, Version)
        Dim result = New Dictionary(Of String, Version)

        ' An empty machine name opens the local machine's registry; both keys are disposed at the
        ' end of the Using block.
        Using baseKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, String.Empty), ndpKey = baseKey.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\")
            For Each versionKeyName As String In ndpKey.GetSubKeyNames()
                If versionKeyName.StartsWith("v") Then
                    Dim versionKey As RegistryKey = ndpKey.OpenSubKey(versionKeyName)
                    ' Install is read with an empty default, so a key that lacks it, or that lacks
                    ' a Version value, is handled by the child-key branch below.
                    Dim name As String = CStr(versionKey.GetValue("Version", ""))

                    If versionKey.GetValue("Install", "").ToString() = "1" And Not String.IsNullOrEmpty(name) Then
                        result(versionKeyName) = New Version(name)
                        ' this indicates that .NET v1.x through v4.4.x must be installed
                        ' but will not be accurate for determining v4.5+ due to the upgrade nature of .NET v4.5+
                        ' For .NET v4.5+ more verbose detection is required.
                    Else
                        ' This should only happen with .NET v4.5+
                        ' Otherwise each child key, such as Client or Full under "v4", is
                        ' examined.
                        For Each subkeyName In versionKey.GetSubKeyNames()
                            Dim subKey As RegistryKey = versionKey.OpenSubKey(subkeyName)
                            name = CStr(subKey.GetValue("Version", ""))

                            ' Only installed child keys count; the child's Version text is
                            ' replaced by the translated Release version when that translation
                            ' succeeds.
                            If subKey.GetValue("Install", "").ToString() = "1" Then
                                'Release
                                Dim release As Integer = CInt(subKey.GetValue("Release", 0))
                                If release > 0 Then
                                    Dim specificVersion As String = GetSpecific45PlusVersion(release)
                                    If Not String.IsNullOrEmpty(specificVersion) Then name = specificVersion
                                End If

                                If Not String.IsNullOrEmpty(name) Then
                                    ' This is Version 4.5 or up, so do not overwrite an existing value,
                                    ' as it should have been written as a "lesser" version (e.g. 4.5)
                                    ' earlier in the loop

                                    Dim ver = New Version(name)
                                    If result.ContainsKey(versionKeyName) Then
                                        If result(versionKeyName) < ver Then
                                            result(versionKeyName) = ver
                                        End If
                                    Else
                                        result(versionKeyName) = ver
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End Using

        Return result
    End Function
End Class
End Namespace
