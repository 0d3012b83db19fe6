Imports Microsoft.Win32

Namespace UpgradeCheck
Public Class SqlNativeClientVersionFromRegistry
    Public Shared Function GetInstalledVersions() As Dictionary(Of String, Version)
        ' From the Upgrade Check requirements:
        '
        ' [Software\Microsoft\Microsoft SQL Native Client\CurrentVersion v] [Version]
        ' [Software\Microsoft\Microsoft SQL Server\SQLNCLI10\CurrentVersion v] [Version]
        ' [Software\Microsoft\Microsoft SQL Server\SQLNCLI11\CurrentVersion v] [Version]
        ' [SOFTWARE\Microsoft\Microsoft SQL Server Native Client 11.0\CurrentVersion\v] [Version]
        ' 
        ' NOTES:  1) Reading the [Version] from the first found of the above in the list
        ' 2) Compare to minimum acceptable value. Based on SP3 hotfix KB3216001 of 2012 with "CU2 (11.3.6537)": 11.3.6537

        Dim result As New Dictionary(Of String, Version)

        ' Every key in the list is read, and only the highest Version is kept under "SQLNCLI", so
        ' the list order does not affect the result.
        Dim regKeys As New List(Of String) From {
            "SOFTWARE\Microsoft\Microsoft SQL Native Client\CurrentVersion",
            "SOFTWARE\Microsoft\Microsoft SQL Server\SQLNCLI10\CurrentVersion",
            "SOFTWARE\Microsoft\Microsoft SQL Server\SQLNCLI11\CurrentVersion",
            "SOFTWARE\Microsoft\Microsoft SQL Server Native Client 11.0\CurrentVersion"
        }
        For Each regKey As String In regKeys

            ' An empty machine name opens the local machine. Which registry view is read follows
            ' the bitness of the process.
            Using baseKey As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, String.Empty), versionKey As RegistryKey = baseKey.OpenSubKey(regKey)
                ' Missing keys and keys with no values are skipped.
                If versionKey Is Nothing OrElse versionKey.ValueCount = 0 Then Continue For

                Dim versionText = CStr(versionKey.GetValue("Version", String.Empty))
                ' A key without a Version value is also skipped.
                If String.IsNullOrEmpty(versionText) Then Continue For

                Dim version = New Version(versionText)
                ' For example, 10.50.1600.1 followed by 11.3.6538.0 leaves 11.3.6538.0.
                If result.ContainsKey("SQLNCLI") Then
                    If result("SQLNCLI") < version Then
                        result("SQLNCLI") = version
                    End If
                Else
                    result("SQLNCLI") = version
                End If
            End Using
        Next

        Return result
    End Function
End Class
End Namespace
