Namespace UpgradeCheck
Public Class CrystalRuntimeVersionFromRegistry
    ''' <summary>
    ''' Reads the DisplayVersion value of a Crystal Reports uninstall entry. The result holds at
    ''' most the single key "CR13Reg".
    ''' </summary>
    Public Shared Function GetInstalledVersions() As Dictionary(Of String, Version)
        Dim result As New Dictionary(Of String, Version)

        Dim versionText As String = String.Empty
        ' Any failure while detecting the OS or reading the registry is swallowed, and an empty
        ' dictionary is returned.
        Try
            ' Determine process bittedness
            Dim is64BitOS = New OperatingSystemArchitecture().Is64BitOperatingSystem

            ' A 64-bit OS reads the 14_1 uninstall key in the 64-bit view. A 32-bit OS reads the
            ' 14_0 key in the 32-bit view.
            If is64BitOS Then
                versionText = RegistryWOW6432.GetRegKey64(RegistryWOW6432.HKEY_LOCAL_MACHINE, CR13_INSTALL_14_1_KEY, CrystalRuntimeVersionFromRegistry.DisplayVersion)
            Else
                versionText = RegistryWOW6432.GetRegKey32(RegistryWOW6432.HKEY_LOCAL_MACHINE, CR13_INSTALL_14_0_KEY, CrystalRuntimeVersionFromRegistry.DisplayVersion)
            End If
        Catch
        End Try

        ' The registry reader returns Nothing for a missing key and an empty string for an unread
        ' value. Both lead to an empty result.
        If (Not String.IsNullOrEmpty(versionText)) Then
            Dim version As New Version(versionText)
            result.Add("CR13Reg", version)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Uninstall entry read on 64-bit Windows.
    ''' </summary>
    Private Const CR13_INSTALL_14_1_KEY As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{81BDC5D8-E319-435E-91F5-0896E599717A}"
    '
    ' On 64-bit Windows systems, this registry key typically did (at one time) point to the actual installation.
    '
    ' JIRA item PCC-309 shows that, on at least one customer system, this registry key (on a 64-bit operating system)
    ' has the 64-bit version of Crystal Reports AND the 32-bit version at one time or another (the latter having been
    ' correctly detected by this OA.
    '
    ' Therefore, the initial fix to correctly identify whether the 32- or 64-bit of the CR runtime is installed was
    ' to adjust the GUID/code to look for the 32-bit version (in case Zalnevel is running in 32-bit compatibility mode
    ' on a 64-bit operating system).
    '
    ' This still only works for 14.0.0.0 though (i.e., for the DisplayVersion = 13.0.31).
    '
    ' The proper method is to see if the installed CrystalDecisions.CrystalReports.Engine.dll assembly version (along with
    ' the version of CrystalDecisions.ReportSource.dll) in the GAC (see the Assembly approach above).
    '
    ' The above is necessary because CR always has installed a 32-bit and 64-bit version of Crystal Reports RunTime –
    ' both versions.  BUT, exactly one of them is installed in the GAC, and that version is the one that matters.
    '
    ' If the application is NOT configured to work in 32 bit mode:
    '
    '   The GAC is a subfolder of %windir%\assembly
    '   The location of the 64-bit component in GAC is %windir%\assembly\GAC_64\CrystalDecisions.CrystalReports.Engine
    '
    ' If the application IS configured to work in 32 bit mode:
    '
    '   The location of the 32-bit components in GAC is %windir%\assembly\GAC_MSIL\CrystalDecisions.CrystalReports.Engine
    Private Const DisplayVersion As String = "DisplayVersion"

    ''' <summary>
    ''' Uninstall entry read on 32-bit Windows.
    ''' </summary>
    Private Const CR13_INSTALL_14_0_KEY As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{0BDA184C-59BA-435D-9CF0-98DB000F503B}"
    '
    ' On 64-bit Windows systems, this registry key correctly points to the 32-bit version of Crystal Reports.  I am assuming that
    ' on 32-bit Windows systems, the registry key also correctly points to the 32-bit version of Crystal Reports.

End Class
End Namespace
