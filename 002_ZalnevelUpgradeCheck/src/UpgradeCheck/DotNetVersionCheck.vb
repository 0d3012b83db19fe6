' Checks that at least one installed .NET Framework version, as collected per registry key, is
' 4.7.2 or later.
Namespace UpgradeCheck
Public Class DotNetVersionCheck
    Inherits VersionCheckRuleBase

    Public Sub New(installedVersions As Dictionary(Of String, Version))
        MyBase.New("4.7.2", installedVersions)
    End Sub

    ''' <summary>
    ''' Any single entry suffices: with v3.5 at 3.5.30729 and v4 at 4.7.2, the v3.5 entry fails the
    ''' test but the loop goes on and v4 passes.
    ''' </summary>
    Public Overrides Function CheckVersion() As VersionCheckResult
        Dim result = New VersionCheckResult() With {
                        .Name = ".NET Framework",
                        .MinimumRequiredVersion = Me.MinimumVersion,
                        .InstalledVersions = Me.InstalledVersions,
                        .VersionDisplayExcludeBuildIfZeroOrLess = True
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
End Class
End Namespace
