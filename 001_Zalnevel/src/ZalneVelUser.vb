''' <summary>
''' A user's stored credential, read through the logged-on client's connection.
''' </summary>
Public NotInheritable Class ZalneVelUser

    Public Property UserName As String
    Public Property Credential As String

    Public Shared Function GetCredentialFromUserName(userName As String) As ZalneVelUser
        Dim result As New ZalneVelUser With {.UserName = userName}
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(Licensing.GetClient().ConnectionString)
            dal.Query = "[dbo].[G_ZalneVelUser_GetCredential]"
            dal.AddParameter("@Username", userName)
            result.Credential = CStr(dal.ExecuteScalar())
        End Using
        Return result
    End Function

End Class
