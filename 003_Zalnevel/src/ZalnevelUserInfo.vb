' Loads a user's id, name, current password salt and password history from one stored procedure.
' The user is found either by id or by user name. Both constructors call GetValues and pass -1 or
' an empty string for the key they do not use.
Imports System.Security
Imports Zalnevel.DataTypes

Public Class ZalnevelUserInfo

    Public Property ZalnevelUserId As Integer
    Public Property ZalnevelUserName As String
    Public Property CurrentPasswordSalt As Byte()
    Public Property PasswordHistory As List(Of SaltAndHash)

#Region " Constructors "
    Public Sub New(zalnevelUserId As Integer, connectionString As String)
        GetValues(zalnevelUserId, "", connectionString)
    End Sub

    Public Sub New(userName As String, connectionString As String)
        GetValues(-1, userName, connectionString)
    End Sub
#End Region

    Private Sub GetValues(userId As Integer, userName As String, connectionString As String)
        ' The list is created before the query, so it is empty rather than Nothing when no rows
        ' come back. In that case the id stays 0 and the name stays Nothing.
        PasswordHistory = New List(Of SaltAndHash)
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(connectionString)
            dal.Query = "[dbo].[G_ZalneVelUser_GetPasswordHistoryInfo]"
            dal.AddParameter("@ZalneVelUserID", userId)
            dal.AddParameter("@Username", userName)
            Using dr As SqlClient.SqlDataReader = dal.ExecuteReader

                ' Every row overwrites the id, name and salt, so the last row's values win. Each
                ' row can add at most one history entry.
                While dr.Read
                    'Create a ZalnevelUserInfo data structure containing all 
                    'password info for a given user.
                    ZalnevelUserId = dr.GetInt32(0)
                    ZalnevelUserName = dr.GetString(1)
                    If Not dr.IsDBNull(2) Then
                        ' The salt is stored as Base64 text. FromBase64String throws
                        ' FormatException if the text is not valid Base64.
                        CurrentPasswordSalt = Convert.FromBase64String(dr.GetString(2))
                    End If
                    'capture password history
                    If Not dr.IsDBNull(3) AndAlso Not dr.IsDBNull(4) Then
                        ' An entry is added only when both the salt column and the hash column are
                        ' non-null. Both are decoded from Base64.
                        PasswordHistory.Add(New SaltAndHash(Convert.FromBase64String(dr.GetString(3)), Convert.FromBase64String(dr.GetString(4))))
                    End If
                End While
            End Using
        End Using

    End Sub
End Class
