Imports System.Collections.Generic

Namespace DataTypes.Collections
''' <summary>
''' Holds a user group's limits. It is filled only by Load.
''' </summary>
Friend NotInheritable Class UserGroupLimitsCollection
    Inherits List(Of UserGroupLimits)

#Region "LoadCollection"

    Public Shared Function Load(ByVal userGroupTID As Integer, ByVal connString As String) As UserGroupLimitsCollection
        Dim mycollection As New UserGroupLimitsCollection()
        Try

            Using dal As New Zalnevel.SqlDataAccessLayer
                Dim lim As UserGroupLimits
                Dim row As DataRow
                dal.CreateConnection(connString)
                'Load data for this userGroup.
                dal.Query = "G_UserGroupLimits_GetInfoListDetail_ByUserGroupTID"
                dal.AddParameter("@UserGroupTID", userGroupTID)
                Using temptable As DataTable = dal.ExecuteDataTable
                    ' A missing table or no rows gives an empty collection, never Nothing.
                    If (Not temptable Is Nothing) Then
                        For Each row In temptable.Rows
                            lim = New UserGroupLimits
                            ' DirectCast needs each column to arrive as Integer. Another numeric
                            ' type or a DBNull throws InvalidCastException.
                            lim.UserGroupLimitsId = DirectCast(row("UserGroupLimitsId"), Integer)
                            lim.UserGroupTId = DirectCast(row("UserGroupTID"), Integer)
                            lim.Module = DirectCast(row("Module"), Integer)
                            lim.Section = DirectCast(row("Section"), Integer)
                            lim.General = DirectCast(row("General"), Integer)
                            lim.Specific = DirectCast(row("Specific"), Integer)
                            ' A DBNull description becomes an empty string rather than throwing.
                            lim.LimitDescription = row("LimitDescription").ToString
                            mycollection.Add(lim)
                        Next row
                    End If
                End Using
            End Using

        Catch ex As Exception
            Throw ex
        End Try
        Return (mycollection)
    End Function

#End Region
End Class
End Namespace
