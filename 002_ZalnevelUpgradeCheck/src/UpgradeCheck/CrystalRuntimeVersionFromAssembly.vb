Imports System.Diagnostics

Namespace UpgradeCheck
Public Class CrystalRuntimeVersionFromAssembly
    Public Shared Function GetInstalledVersions() As Dictionary(Of String, Version)
        Dim result As New Dictionary(Of String, Version)

        Dim versionText As String = String.Empty
        ' Any failure to load the strong-named assembly, for example when it is not installed, is
        ' swallowed and leaves versionText empty.
        Try
            ' https://answers.sap.com/questions/11816289/crystal-reports-version.html
            ' Paraphrased from the above post:
            ' 
            ' File version of ...\SAP Crystal Reports\dotnet\CrystalDecisions.CrystalReports.Engine.dll file governs the version of the runtime.
            '
            ' All other assemblies can be ignored for version checking purposes because they will be the same version **across all 
            ' fix pack releases** for the particular release (**including Service Packs**).
            versionText = FileVersionInfo.GetVersionInfo(Reflection.Assembly.Load("CrystalDecisions.CrystalReports.Engine, Version=13.0.3500.0, Culture=neutral, PublicKeyToken=692fbea5521e1304").Location).FileVersion
        Catch
        End Try

        ' With no file version, an empty dictionary is returned, and the caller adds no "File"
        ' entry.
        If (Not String.IsNullOrEmpty(versionText)) Then
            Dim version As New Version(versionText)
            result.Add("CR13File", version)
        End If

        Return result
    End Function
End Class
End Namespace
