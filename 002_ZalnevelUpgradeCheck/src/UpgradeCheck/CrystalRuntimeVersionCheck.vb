' Decides whether the Crystal Reports runtime meets a minimum version, using versions gathered
' from the registry and from the engine assembly. GetInstalledVersions builds the map that the
' constructor takes, and CheckVersion passes if any one entry reaches the minimum.
Namespace UpgradeCheck
Public Class CrystalRuntimeVersionCheck
    Inherits VersionCheckRuleBase

    Public Sub New(installedVersions As Dictionary(Of String, Version))
        ' 13.0.20.2343 is the minimum version per Crystal Reports Release Notes (for v13.0.20, a.k.a. Service Pack 20).
        ' 13.0.21.2533 is the version distributed with Zalnevel 10.2.30388.
        MyBase.New("13.0.21.2533", installedVersions)
    End Sub

    ''' <summary>
    ''' Passes as soon as one installed version is at or above the minimum, so a registry entry of
    ''' 13.0.20 still passes if the assembly reports 13.0.21.2533 or later; with an empty map
    ''' MeetsRequirement is never set.
    ''' </summary>
    Public Overrides Function CheckVersion() As VersionCheckResult
        Dim result = New VersionCheckResult() With {
                        .Name = "SAP Crystal Reports for .NET",
                        .MinimumRequiredVersion = Me.MinimumVersion,
                        .InstalledVersions = Me.InstalledVersions
                    }

        If Me.InstalledVersions.Values.Count > 0 Then
            For Each ver In Me.InstalledVersions.Values
                If ver >= result.MinimumRequiredVersion Then
                    result.MeetsRequirement = True
                    Exit For
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Each reader returns at most one entry under a fixed key, so a non-zero count means the
    ''' indexed key exists; the result holds up to two entries, "Reg" and "File", and is empty when
    ''' neither source yields a version.
    ''' </summary>
    Public Shared Function GetInstalledVersions() As Dictionary(Of String, Version)
        Dim result = New Dictionary(Of String, Version)

        Dim versionFromRegistry = CrystalRuntimeVersionFromRegistry.GetInstalledVersions
        If versionFromRegistry IsNot Nothing AndAlso versionFromRegistry.Count > 0 Then
            result.Add("Reg", versionFromRegistry("CR13Reg"))
        End If

        Dim versionFromAssembly = CrystalRuntimeVersionFromAssembly.GetInstalledVersions
        If versionFromAssembly IsNot Nothing AndAlso versionFromAssembly.Count > 0 Then
            result.Add("File", versionFromAssembly("CR13File"))
        End If

        Return result
    End Function
End Class
End Namespace
