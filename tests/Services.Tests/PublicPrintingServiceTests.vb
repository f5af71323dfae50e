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
        Assert.False(_service.ArePublicPrintingOptionsSet())
        Assert.Contains("not set", _service.DoesUserHaveAccessToPublicPrintingDepartment(1).Reason)
        Dim departments As New DepartmentService(_db.ConnectionString)
        Dim publicDepartment As New Department With {.Name = "Public"}
        departments.SaveDepartment(publicDepartment, True)
        _service.SavePublicPrintingOptions(publicDepartment.DepartmentId, 0)
        Assert.False(_service.ArePublicPrintingOptionsSet())
        _service.SavePublicPrintingOptions(publicDepartment.DepartmentId, 3)
        Assert.True(_service.ArePublicPrintingOptionsSet())

        Dim refused = _service.DoesUserHaveAccessToPublicPrintingDepartment(1)
        Assert.False(refused.CanAccess)
        Assert.Contains("not assigned", refused.Reason)
        Using context = _db.CreateContext()
            context.UserDepartments.Add(New UserDepartment With {.UserId = 1, .DepartmentId = publicDepartment.DepartmentId})
            context.SaveChanges()
        End Using
        Assert.True(_service.DoesUserHaveAccessToPublicPrintingDepartment(1).CanAccess)

        Dim info = _service.GetPublicPrintingOptionsInitializationInfo(1)
        Assert.Equal({"", "Public"}, info.Departments.Select(Function(d) d.Display))
        Assert.Equal((publicDepartment.DepartmentId, 3), (info.PublicPrintingDepartment, info.PublicPrintingInstrument))
        Assert.Throws(Of ArgumentException)(Sub() _service.GetPublicPrintingOptionsInitializationInfo(0))

        departments.DeleteDepartmentAlongWithOptions(publicDepartment.DepartmentId)
        Assert.False(_service.ArePublicPrintingOptionsSet())
    End Sub
End Class
