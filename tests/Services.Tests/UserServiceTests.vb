Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports Processors.Data
Imports Xunit

Public Class UserServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As UserService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New UserService(db.ConnectionString)
    End Sub

    Private Function _AddUser(userName As String, Optional fullName As String = Nothing, Optional trackPrints As Boolean = False, Optional publicPrinting As Boolean = False) As Integer
        Using context = _db.CreateContext()
            Dim user As New UserEntity With {.UserName = userName, .FullName = fullName, .Active = True, .TrackPrints = trackPrints, .IsPublicPrintingUser = publicPrinting}
            context.Users.Add(user)
            context.SaveChanges()
            Return user.UserId
        End Using
    End Function

    <Fact>
    Public Sub LookUpUsers()
        Dim clerkId = _AddUser("clerk", "Carla Clerk", trackPrints:=True)
        Dim kioskId = _AddUser("kiosk", publicPrinting:=True)
        Using context = _db.CreateContext()
            context.UserDepartments.AddRange(New UserDepartment With {.UserId = clerkId, .DepartmentId = 7}, New UserDepartment With {.UserId = clerkId, .DepartmentId = 3})
            context.SaveChanges()
        End Using
        Assert.Equal("Carla Clerk", _service.GetUser("clerk").FullName)
        Assert.Null(_service.GetUser("nobody"))
        Dim tracked = _service.GetUsersForSelection(New UserCriteria With {.OnlyTrackingPrintsUsers = True, .IncludeAllUserEntry = True})
        Assert.Equal({"All Users", "Carla Clerk"}, tracked.Select(Function(i) i.Display))
        Assert.Equal(0, tracked(0).Value)
        Assert.Contains(_service.GetUsersForSelection(New UserCriteria), Function(i) i.Value = kioskId AndAlso i.Display = "kiosk")
        Assert.Throws(Of ArgumentNullException)(Sub() _service.GetUsersForSelection(Nothing))
        Assert.Equal("Administrators", _service.GetUsersWithRoles().Single(Function(u) u.UserName = "admin").Roles.Single().Display)
        Assert.True(_service.IsPublicPrintingUser(kioskId))
        Assert.False(_service.IsPublicPrintingUser(clerkId))
        Assert.Equal({3, 7}, _service.GetUserDepartments(clerkId))
    End Sub

    <Fact>
    Public Sub SaveUserRole_GrantsAndTakesAway_ChecksArguments()
        Dim userId = _AddUser("roleuser")
        _service.SaveUserRole(userId, 1, True)
        _service.SaveUserRole(userId, 1, True)
        Assert.Single(_service.GetUsersWithRoles().Single(Function(u) u.UserId = userId).Roles)
        _service.SaveUserRole(userId, 1, False)
        Assert.Empty(_service.GetUsersWithRoles().Single(Function(u) u.UserId = userId).Roles)
        Assert.Throws(Of ArgumentException)(Sub() _service.SaveUserRole(0, 1, True))
        Assert.Throws(Of ArgumentException)(Sub() _service.SaveUserRole(userId, 0, True))
        Assert.Throws(Of OverflowException)(Sub() _service.SaveUserRole(userId, Long.MaxValue, True))
    End Sub

    <Fact>
    Public Sub EmailAddresses_ListBecomesTheUsersAddresses()
        Dim userId = _AddUser("mailer")
        _service.UpdateUserEmailAddressList(New List(Of String) From {"a@x.org", "b@x.org"}, userId)
        _service.UpdateUserEmailAddressList(New List(Of String) From {"B@x.org", "c@x.org"}, userId)
        Assert.Equal({"b@x.org", "c@x.org"}, _service.GetUserEmailAddressListing(userId).Select(Function(e) e.Address))
        Assert.Throws(Of ArgumentException)(Sub() _service.UpdateUserEmailAddressList(New List(Of String) From {"d@x.org", " "}, userId))
        Assert.Equal(2, _service.GetUserEmailAddressListing(userId).Count)
        _service.RemoveUserEmailAddress(userId, "C@X.org")
        Assert.Equal("b@x.org", _service.GetUserEmailAddressListing(userId).Single().Address)
    End Sub

    <Fact>
    Public Sub EmailSignature_SavedPerUser()
        Dim userId = _AddUser("signer")
        Assert.Equal(String.Empty, _service.GetEmailSignature(userId))
        _service.SaveEmailSignature(userId, "Regards," & vbLf & "Recorder")
        _service.SaveEmailSignature(userId, "Thanks")
        Assert.Equal("Thanks", _service.GetEmailSignature(userId))
        Assert.Equal(String.Empty, _service.GetEmailSignature(1))
    End Sub
End Class
