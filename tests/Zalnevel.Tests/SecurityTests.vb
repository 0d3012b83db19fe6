Imports System.Runtime.Serialization.Formatters.Binary
Imports Zalnevel.Security

Public Class SecurityTests

    ''' <summary>
    ''' The user ID also serves as the non-zero token handle; the group ID decides the account type,
    ''' with 5 giving Normal and 99 giving SystemAdministrator.
    ''' </summary>
    Private Shared Function NewPrincipal(userId As Integer, groupId As Integer) As ZalnevelPrincipal
        Dim info As New ZalnevelIdentityUserInfo With {.ZalneVelUserId = userId, .FirstName = "Ann", .LastName = "Lee", .MiddleInit = "B",
                                                       .Initials = "ABL", .PersonId = 7, .Identifier = "AL", .UserGroupTId = groupId}
        Return New ZalnevelPrincipal(New ZalnevelIdentity(info, New IntPtr(userId), 99))
    End Function

    <Fact>
    Public Sub PrincipalSurvivesSerialization()
        ' The principal goes through a BinaryFormatter round trip in memory, and the copy is
        ' checked field by field.
        Dim formatter As New BinaryFormatter()
        Using stream As New MemoryStream()
            formatter.Serialize(stream, NewPrincipal(42, 5))
            stream.Position = 0
            Dim copy = DirectCast(formatter.Deserialize(stream), ZalnevelPrincipal)
            Dim identity = DirectCast(copy.Identity, ZalnevelIdentity)
            ' The name is expected to be first name, middle initial and last name joined by single
            ' spaces.
            Assert.Equal("Ann B Lee", identity.Name)
            Assert.Equal(42, identity.ZalnevelUserId)
            Assert.Equal(7, identity.PersonId)
            ' The copy is expected to remain authenticated, and group 5 to keep the Normal account
            ' type.
            Assert.True(identity.IsAuthenticated)
            Assert.Equal(ZalnevelAccountType.Normal, identity.AccountType)
        End Using
    End Sub

    <Fact>
    Public Sub AccountTypeAndRoles()
        Dim admin = NewPrincipal(42, 99)
        ' Group 99 is expected to give the SystemAdministrator account type.
        Assert.Equal(ZalnevelAccountType.SystemAdministrator, DirectCast(admin.Identity, ZalnevelIdentity).AccountType)
        ' Role names are not granted by this principal, built-in roles included.
        Assert.False(admin.IsInRole(ZalnevelBuiltInRole.SystemAdministrator))
        Assert.False(admin.IsInRole(ZalnevelBuiltInRole.Backdoor))
        Assert.False(admin.IsInRole("System Supervisor"))
        ' A missing identity is refused with ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() New ZalnevelPrincipal(Nothing))
        ' An authenticated identity needs a token.
        Assert.ThrowsAny(Of Exception)(Function() New ZalnevelIdentity(New ZalnevelIdentityUserInfo With {.ZalneVelUserId = 1}, IntPtr.Zero, 0))
    End Sub

End Class
