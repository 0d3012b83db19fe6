' Builds the limit list for one user group from the database. Load opens a SqlDataAccessLayer and
' calls a stored procedure filtered by the group id. It then maps each DataTable row, in row
' order, to a new UserGroupLimits object in the returned list.
Imports System.Collections.Generic

Namespace DataTypes.Collections
Friend NotInheritable Class UserGroupLimitsCollection
    Inherits List(Of UserGroupLimits)

#Region "LoadCollection"

    Public Shared Function Load(ByVal userGroupTID As Integer, ByVal connString As String) As UserGroupLimitsCollection
        Dim limits As New UserGroupLimitsCollection()
        Try

            Using dal As New Zalnevel.SqlDataAccessLayer
                Dim limit As UserGroupLimits
                Dim row As DataRow
                dal.CreateConnection(connString)
                'Load data for this userGroup.
                dal.Query = "G_UserGroupLimits_GetInfoListDetail_ByUserGroupTID"
                dal.AddParameter("@UserGroupTID", userGroupTID)
                ' If no table comes back, the method returns an empty collection instead of
                ' Nothing.
                Using limitsTable As DataTable = dal.ExecuteDataTable
                    If (Not limitsTable Is Nothing) Then
                        For Each row In limitsTable.Rows
                            limit = New UserGroupLimits
                            ' DirectCast needs these columns to hold Integer values exactly. A
                            ' DBNull or any other numeric type throws InvalidCastException.
                            limit.UserGroupLimitsId = DirectCast(row("UserGroupLimitsId"), Integer)
                            limit.UserGroupTId = DirectCast(row("UserGroupTID"), Integer)
                            limit.Module = DirectCast(row("Module"), Integer)
                            limit.Section = DirectCast(row("Section"), Integer)
                            limit.General = DirectCast(row("General"), Integer)
                            limit.Specific = DirectCast(row("Specific"), Integer)
                            ' ToString turns a DBNull description into an empty string instead of
                            ' throwing.
                            limit.LimitDescription = row("LimitDescription").ToString
                            limits.Add(limit)
                        Next row
                    End If
                End Using
            End Using

        Catch ex As Exception
            Throw ex
        End Try
        Return limits
    End Function

#End Region
End Class
End Namespace
