' Aggregates requirement results with an overall outcome; MeetsRequirements is True only when the
' list is non-empty and OverallResult, which defaults to Failure, has been set to Success.
Imports Zalnevel.UpgradeCheck.UpgradeCheck

Public Class UpgradeCheckResult
    Public Property Requirements As IList(Of VersionCheckResult)
    Public ReadOnly Property MeetsRequirements As Boolean
        Get
            Return (Requirements IsNot Nothing AndAlso Requirements.Count > 0) AndAlso (OverallResult = UpgradeOverallResult.Success)
        End Get
    End Property
    Public Property OverallResult As UpgradeOverallResult = UpgradeOverallResult.Failure
End Class
