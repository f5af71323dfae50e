Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports Processors.Data
Imports Xunit

''' <summary>
''' Tests create their own users, apart from user 1, whom the shared fixture database already holds.
''' </summary>
Public Class UserServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As UserService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New UserService(db.ConnectionString)
    End Sub

    ''' <summary>
    ''' Saves twice because the department row needs the generated UserId. A tracked user is never a
    ''' public printing user, and the other way round. Every user gets department 7.
    ''' </summary>
    Private Function _AddUser(name As String, Optional tracked As Boolean = False) As Integer
        Using context = _db.CreateContext()
            Dim user As New UserEntity With {.UserName = name, .FullName = name.ToUpper(), .TrackPrints = tracked, .IsPublicPrintingUser = Not tracked}
            context.Users.Add(user)
            context.SaveChanges()
            context.UserDepartments.Add(New UserDepartment With {.UserId = user.UserId, .DepartmentId = 7})
            context.SaveChanges()
            Return user.UserId
        End Using
    End Function

    <Fact>
    Public Sub LookUpUsersAndRoles()
        Dim clerkId = _AddUser("clerk", tracked:=True)
        Assert.Equal("CLERK", _service.GetUser("clerk").FullName)
        ' Only users who track prints are listed, after the "All Users" entry.
        Assert.Equal({"All Users", "CLERK"}, _service.GetUsersForSelection(New UserCriteria With {.OnlyTrackingPrintsUsers = True, .IncludeAllUserEntry = True}).Select(Function(i) i.Display))
        Assert.True(_service.IsPublicPrintingUser(_AddUser("kiosk")))
        Assert.Equal({7}, _service.GetUserDepartments(clerkId))
        ' A lambda, so each call re-reads the roles after the latest save.
        Dim roles = Function() _service.GetUsersWithRoles().Single(Function(u) u.UserId = clerkId).Roles
        ' True adds role 1 ("Administrators") to the user, and False removes it again.
        _service.SaveUserRole(clerkId, 1, True)
        Assert.Equal("Administrators", roles().Single().Display)
        _service.SaveUserRole(clerkId, 1, False)
        Assert.Empty(roles())
        ' User id 0 is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() _service.SaveUserRole(0, 1, True))
    End Sub

    <Fact>
    Public Sub EmailAddressesAndSignature()
        _service.UpdateUserEmailAddressList(New List(Of String) From {"a@x.org", "b@x.org"}, 1)
        _service.UpdateUserEmailAddressList(New List(Of String) From {"B@x.org", "c@x.org"}, 1)
        ' Each update replaces the whole list. The address keeps the casing of the latest list.
        Assert.Equal({"B@x.org", "c@x.org"}, _service.GetUserEmailAddressListing(1).Select(Function(e) e.Address))
        Assert.Throws(Of ArgumentException)(Sub() _service.UpdateUserEmailAddressList(New List(Of String) From {"d@x.org", " "}, 1))
        ' Removal matches the address regardless of case.
        _service.RemoveUserEmailAddress(1, "C@X.org")
        Assert.Equal("B@x.org", _service.GetUserEmailAddressListing(1).Single().Address)
        _service.SaveEmailSignature(1, "Thanks")
        Assert.Equal("Thanks", _service.GetEmailSignature(1))
    End Sub
End Class
