Namespace UpgradeCheck
Public Class SqlNativeClientVersionCheck
    Inherits VersionCheckRuleBase

    Public Sub New(installedVersions As Dictionary(Of String, Version))
        ' Minimum Native Client version. For example, 11.3.6538 passes and 11.0.2100 does not.
        MyBase.New("11.3.6500", installedVersions)
    End Sub

    Public Overrides Function CheckVersion() As VersionCheckResult
                        ' We want to present the SQL Native Client version check as a warning because the
                        ' upgrade DB upgrade scripts shouldn't require the SQL Native Client (although the DB upgrade
                        ' install is currently hard-coded to install the SQL Native Client ENU msi if it is not detected
                        ' on the user's machine 
        Dim result = New VersionCheckResult() With {
                        .Name = "SQL Native Client",
                        .MinimumRequiredVersion = Me.MinimumVersion,
                        .InstalledVersions = Me.InstalledVersions,
                        .TreatFailureAsWarning = True
                    }

        ' The reader stores at most one entry, so in practice this compares a single highest
        ' version.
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
