Imports Zalnevel.UpgradeCheck
Imports Zalnevel.UpgradeCheck.UpgradeCheck

' The host's part: check this computer against the upgrade requirements and show the result.
Module Program

    <STAThread>
    Function Main() As Integer
        Dim result As UpgradeCheckResult
        Try
            result = New UpgradeRequirementChecker().CheckUpgradeRequirements()
        Catch ex As Exception
            ' The checker reads Windows itself (kernel32, the registry through advapi32).
            Console.Error.WriteLine("The upgrade check needs Windows: " & ex.Message)
            Return 1
        End Try
        Using dialog As New Forms.UpgradeCheck(result)
            dialog.ShowDialog()
        End Using
        Return 0
    End Function

End Module
