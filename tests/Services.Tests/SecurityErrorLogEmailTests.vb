Imports DocuProCommon.Entities
Imports Processors.Data
Imports Xunit

''' <summary>
''' No collection attribute, so xUnit may run this class in parallel with other classes.
''' </summary>
Public Class SecurityErrorLogEmailTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture

    Public Sub New(db As DatabaseFixture)
        _db = db
    End Sub

    <Fact>
    Public Sub Security_PasswordAndRoleKeys()
        ' The stored password is made with UtilitiesService.Hash, the same hash that IsValidUser
        ' must compare against.
        Dim hash As String = New UtilitiesService(_db.ConnectionString).Hash("s3cret")
        Using context = _db.CreateContext()
            context.Users.Add(New UserEntity With {.UserName = "clerk", .PasswordHash = hash, .Active = True})
            context.Users.Add(New UserEntity With {.UserName = "gone", .PasswordHash = hash, .Active = False})
            context.SaveChanges()
        End Using
        Dim security As New SecurityService(_db.ConnectionString)
        Assert.True(security.IsValidUser("clerk", "s3cret"))
        Assert.False(security.IsValidUser("clerk", "wrong"))
        ' The right password still fails for a user marked inactive.
        Assert.False(security.IsValidUser("gone", "s3cret"))
        ' "admin" is not added here; the fixture's data must already grant it this key.
        Assert.True(security.IsUserAuthorized("admin", "view_res"))
        Assert.False(security.IsUserAuthorized("clerk", "view_res"))
        ' An empty key throws instead of returning False.
        Assert.Throws(Of ArgumentException)(Sub() security.IsUserAuthorized("clerk", ""))
    End Sub

    <Fact>
    Public Sub ErrorLog_AddReturnsIdAndLogEmailMarksIt()
        Dim service As New ErrorLogService(_db.ConnectionString)
        Dim entry As New ErrorLogEntity With {.Message = "boom", .Workstation = "ws1"}
        service.AddErrorLog(entry)
        ' AddErrorLog writes the new row's id back into the entity that was passed in.
        Assert.True(entry.ErrorLogId > 0)
        service.LogEmail(entry.ErrorLogId)
        Using context = _db.CreateContext()
            Assert.True(context.ErrorLogs.Find(entry.ErrorLogId).Emailed)
        End Using
    End Sub

    <Fact>
    Public Sub Email_AddressChecksAndFormSettings()
        Dim service As New EmailService(_db.ConnectionString)
        Assert.False(service.AreAnyEmailAddressesInvalid(New List(Of String) From {"clerk@county.gov"}))
        ' One invalid entry is enough to make the whole list count as invalid.
        Assert.True(service.AreAnyEmailAddressesInvalid(New List(Of String) From {"clerk@county.gov", "not an address"}))
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        ' "587abc" is read back as 587, so the port is taken from the value's leading digits.
        utilities.SetOption(New DocuProCommon.Criteria.OptionCriteria With {.OptionKey = "email_port", .OptionValue = "587abc", .UserId = 1})
        utilities.SetOption(New DocuProCommon.Criteria.OptionCriteria With {.OptionKey = "email_server", .OptionValue = "smtp.county.gov"})
        ' The method returns a more general info type, so the cast is needed to read the email
        ' fields.
        Dim info = CType(service.GetEmailSearchResultsFormInitializationInfo(1), DocuProCommon.Email.InitializationInfo.EmailSearchResultImagesInitializationInfo)
        Assert.Equal(587, info.EmailPort)
        Assert.Equal("smtp.county.gov", info.EmailServer)
    End Sub
End Class
