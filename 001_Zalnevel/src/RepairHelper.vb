''' <summary>
''' Runs the database repair for a logged-on user through the client's connection (v10.3
''' databases only) and returns the repair's report.
''' </summary>
Public Class RepairHelper

    Private ReadOnly _zalnevelUserId As Integer
    Private ReadOnly _databaseVersion As Version

    Public Sub New(zalnevelUserId As Integer, databaseVersion As Version)
        _zalnevelUserId = zalnevelUserId
        _databaseVersion = databaseVersion
    End Sub

    Public Function RunRepair() As String
        If _databaseVersion Is Nothing OrElse _databaseVersion.Major <> 10 OrElse _databaseVersion.Minor <> 3 Then
            Return "Repair applies to version 10.3 databases only."
        End If
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(Licensing.GetClient().ConnectionString)
            dal.Query = "[dbo].[P_Database_Repair]"
            dal.AddParameter("@ZalneVelUserID", _zalnevelUserId)
            Return CStr(dal.ExecuteScalar())
        End Using
    End Function

End Class
