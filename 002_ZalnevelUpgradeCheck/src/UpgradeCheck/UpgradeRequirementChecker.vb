' Runs a list of version-check rules and folds their individual results into one overall verdict.
' The parameterless constructor builds its default rules from versions detected on the running
' machine, while the other constructor accepts any list, so other rules can be passed in.
' CheckUpgradeRequirements calls each rule's CheckVersion in list order, keeps every result, and
' lowers the overall value from Success to Warning or Failure as unmet requirements appear. Each
' rule derives from VersionCheckRuleBase, which checks and stores the minimum version and the
' installed-version dictionary that subclasses compare against.
Namespace UpgradeCheck

	Public Enum UpgradeOverallResult
		Failure = 0
		Warning = 1
		Information = 2
		Success = 3
	End Enum

	Public Class UpgradeRequirementChecker

		''' <summary>
		''' Rules run in list order; a null or empty list makes CheckUpgradeRequirements return
		''' Nothing.
		''' </summary>
		Private ReadOnly _rules As IList(Of IVersionCheckRule)

		Public Sub New()
			Me.New(New IVersionCheckRule() {
				New WindowsVersionCheck(Environment.OSVersion, WindowsVersionCheck.GetOsVersionInfoEx()),
				New DotNetVersionCheck(DotNetVersionsFromRegistry.GetInstalledVersions()),
				New CrystalRuntimeVersionCheck(CrystalRuntimeVersionCheck.GetInstalledVersions()),
				New SqlNativeClientVersionCheck(SqlNativeClientVersionFromRegistry.GetInstalledVersions())
				})
		End Sub

		Public Sub New(rules As IList(Of IVersionCheckRule))
			_rules = rules
		End Sub

		Public Function CheckUpgradeRequirements() As UpgradeCheckResult
			' Callers get Nothing here, not a result object, so they must check for it.
			If _rules Is Nothing OrElse _rules.Count < 1 Then
				Return Nothing
			End If

			Dim result As UpgradeOverallResult = UpgradeOverallResult.Success

			Dim resultObject As New UpgradeCheckResult()
			Dim individualResults As New List(Of VersionCheckResult)()

			For Each rule As IVersionCheckRule In _rules
				Dim checkResult As VersionCheckResult = rule.CheckVersion()

				individualResults.Add(checkResult)

				' Failure always wins: a warning only replaces Success. For example, results of
				' warning, failure, warning give Warning, then Failure, and Failure stays to the
				' end.
				If Not checkResult.MeetsRequirement Then
					If checkResult.TreatFailureAsWarning AndAlso result = UpgradeOverallResult.Success Then
						result = UpgradeOverallResult.Warning
					ElseIf Not checkResult.TreatFailureAsWarning Then
						result = UpgradeOverallResult.Failure
					End If
				End If
			Next

			resultObject.Requirements = individualResults

			If individualResults.Count = 0 Then
				result = UpgradeOverallResult.Information
			End If
			resultObject.OverallResult = result

			Return resultObject
		End Function

	End Class

	Public Class VersionCheckResult
		Public Property Name As String
		Public Property MinimumRequiredVersion As Version
		Public Property InstalledVersions As Dictionary(Of String, Version)

		Public ReadOnly Property MaxInstalledVersion As Version
			Get
				' With no versions there is no maximum, so MaxInstalledVersionDisplay returns an
				' empty string.
				If InstalledVersions Is Nothing OrElse InstalledVersions.Values.Count < 1 Then
					Return Nothing
				End If

				' Each installed version is compared with the current largest using Version
				' comparison, and the largest is kept.
				Dim max As New Version(0, 0)

				For Each v As Version In InstalledVersions.Values
					If v > max Then
						max = v
					End If
				Next

				Return max
			End Get
		End Property

		Public ReadOnly Property MaxInstalledVersionDisplay As String
			Get
				If MaxInstalledVersion Is Nothing Then
					Return String.Empty
				End If

				Dim v As Version = MaxInstalledVersion
				Dim result As String = String.Format("{0}.{1}", v.Major, v.Minor)

				' With the defaults, the build is always shown and the revision only when it is
				' above zero. For example, 10.0.14393.0 displays as "10.0.14393".
				If v.Build > 0 OrElse Not VersionDisplayExcludeBuildIfZeroOrLess Then
					result &= String.Format(".{0}", v.Build)
				End If

				If v.Revision > 0 OrElse Not VersionDisplayExcludeRevisionIfZeroOrLess Then
					result &= String.Format(".{0}", v.Revision)
				End If

				Return result
			End Get
		End Property

		Public Property VersionDisplayExcludeBuildIfZeroOrLess As Boolean = False
		Public Property VersionDisplayExcludeRevisionIfZeroOrLess As Boolean = True

		Public Property MeetsRequirement As Boolean = False
		Public Property TreatFailureAsWarning As Boolean = False

	End Class

	Public Interface IVersionCheckRule
		Function CheckVersion() As VersionCheckResult
	End Interface

	Public MustInherit Class VersionCheckRuleBase
		Implements IVersionCheckRule

		''' <summary>
		''' Maps a display key to a version and is read by subclasses when they build their results.
		''' </summary>
		Protected ReadOnly InstalledVersions As Dictionary(Of String, Version)

		Private _MinimumVersion As Version
		Public ReadOnly Property MinimumVersion As Version
			Get
				Return _MinimumVersion
			End Get
		End Property


		Public Sub New(minimumVersion As String, installedVersions As Dictionary(Of String, Version))
			' Only null or empty strings are rejected here; a malformed string makes the Version
			' constructor throw instead.
			If String.IsNullOrEmpty(minimumVersion) Then
				Throw New ArgumentNullException("minimumVersion")
			End If

			If installedVersions Is Nothing Then
				Throw New ArgumentNullException("installedVersions")
			End If

			_MinimumVersion = New Version(minimumVersion)
			Me.InstalledVersions = installedVersions
		End Sub

		Public MustOverride Function CheckVersion() As VersionCheckResult Implements IVersionCheckRule.CheckVersion
	End Class

End Namespace
