Imports DocuProCommon.POCO
Imports Processors.Data
Imports Xunit

Public Class PublicPrintingServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As PublicPrintingService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New PublicPrintingService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub PublicPrintingOptions_AccessAndWhyNot()
        ' The lambda runs the check afresh on each call, so each assertion sees the options and
        ' links as they stand at that moment.
        Dim access = Function() _service.DoesUserHaveAccessToPublicPrintingDepartment(1)
        ' Before any options are saved, the reason says they are not set.
        Assert.Contains("not set", access().Reason)
        Dim departments As New DepartmentService(_db.ConnectionString), department As New Department With {.Name = "Public"}
        departments.SaveDepartment(department, True)
        ' Options hold the department just saved and instrument 3.
        _service.SavePublicPrintingOptions(department.DepartmentId, 3)
        Assert.True(_service.ArePublicPrintingOptionsSet())
        ' With options set but user 1 not in the department, the reason changes to not assigned.
        Assert.Contains("not assigned", access().Reason)
        Using context = _db.CreateContext()
            context.UserDepartments.Add(New UserDepartment With {.UserId = 1, .DepartmentId = department.DepartmentId})
            context.SaveChanges()
        End Using
        ' Linking user 1 to the department is enough to grant access.
        Assert.True(access().CanAccess)
        Dim info = _service.GetPublicPrintingOptionsInitializationInfo(1)
        ' The new department is expected second in the list, at index 1, with the saved options
        ' read back.
        Assert.Equal(("Public", department.DepartmentId, 3), (info.Departments(1).Display, info.PublicPrintingDepartment, info.PublicPrintingInstrument))
        departments.DeleteDepartmentAlongWithOptions(department.DepartmentId)
        ' Deleting the department along with its options leaves the options unset again.
        Assert.False(_service.ArePublicPrintingOptionsSet())
    End Sub
End Class
