Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data
Imports Xunit

Public Class DepartmentServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As DepartmentService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New DepartmentService(db.ConnectionString)
    End Sub

    ''' <summary>
    ''' Every department made here numbers incrementally starting at 5, so the numbering test can
    ''' see an increment and a reset.
    ''' </summary>
    Private Function _Add(name As String, Optional resets As Boolean = False) As Integer
        Dim department As New Department With {.Name = name, .UsesIncrementalNumbering = True, .NextAvailableDocumentNumber = 5, .ResetIncrementalAnnually = resets}
        Assert.Empty(_service.SaveDepartment(department, True))
        Return department.DepartmentId
    End Function

    <Fact>
    Public Sub KeepDepartments()
        Dim landId = _Add("Land"), otherId = _Add("Other")
        ' This one differs from "Land" by case and a leading space, and has next number 0. The
        ' test expects two problems.
        Assert.Equal(2, _service.SaveDepartment(New Department With {.Name = " land", .UsesIncrementalNumbering = True, .NextAvailableDocumentNumber = 0}, True).Count)
        Assert.Equal("Other", _service.GetDepartmentName(otherId))
        Assert.Contains(_service.GetDepartmentsList(), Function(d) d.Name = "Land")
        ' User 1 is linked only to Other, an active instrument is added, and a document is placed
        ' in Other, all written directly.
        Using context = _db.CreateContext()
            context.UserDepartments.Add(New UserDepartment With {.UserId = 1, .DepartmentId = otherId})
            context.Instruments.Add(New InstrumentEntity With {.Name = "Deed", .Active = True})
            context.SaveChanges()
            context.Database.ExecuteSql($"INSERT INTO documents (department_id) VALUES ({otherId})")
        End Using
        ' With IncludeAdditionalItemFirst, a blank entry comes before the only department user 1
        ' belongs to.
        Assert.Equal({"", "Other"}, _service.GetDepartmentsForSelection(New DepartmentCriteria With {.UserId = 1, .IncludeAdditionalItemFirst = True}).Select(Function(i) i.Display))
        Assert.Equal(landId, _service.GetDepartmentsForSelection(New DepartmentCriteria With {.DepartmentIDFilters = New List(Of Integer) From {landId}}).Single().Value)
        Dim info = _service.GetEditDepartmentInitializationInfo(landId)
        ' The edit info lists the active instrument "Deed" as a choice.
        Assert.Equal(("Land", "Deed"), (info.Department.Name, info.Instruments.Single().Display))
        ' Other holds a document, so deletion is refused with a message naming the count.
        Assert.Contains("1 document", _service.DeleteDepartmentAlongWithOptions(otherId).Single().Message)
        ' Land has no documents, so it is deleted with its options and returns no problems.
        Assert.Empty(_service.DeleteDepartmentAlongWithOptions(landId))
        Assert.Null(_service.GetDepartment(landId))
    End Sub

    <Fact>
    Public Sub NumbersAndFees()
        Dim yearlyId = _Add("Yearly", resets:=True), steadyId = _Add("Steady")
        ' Steady moves from 5 to 6.
        _service.IncrementDepartmentNextAvailableDocumentNumber(steadyId)
        Assert.Equal({"Yearly"}, _service.GetDepartmentsThatResetIncrementalAnnually())
        _service.ResetNextAvailableDocumentNumberForApplicableDepartments()
        ' Only the department that resets annually goes back to 1; Steady keeps 6.
        Assert.Equal((1, 6), (_service.GetDepartment(yearlyId).NextAvailableDocumentNumber, _service.GetDepartment(steadyId).NextAvailableDocumentNumber))
        Using context = _db.CreateContext()
            context.FeeStructures.Add(New FeeStructure With {.FeeStructureId = 4, .Name = "Standard"})
            ' The link uses the explicit fee structure id 4, so the lookup below must follow it to
            ' "Standard".
            context.DepartmentInstruments.Add(New DepartmentInstrument With {.DepartmentId = yearlyId, .InstrumentId = 9, .FeeStructureId = 4})
            context.SaveChanges()
        End Using
        Assert.Equal("Standard", _service.GetFeeStructureForDepartmentAndInstrument(yearlyId, 9).Name)
        Dim grid = DirectCast(_service.GetDepartmentsForEditInstrumentFormGrid(9), List(Of DepartmentInstrumentGridItem))
        ' The grid row for Yearly carries fee structure 4 from the link above.
        Assert.Equal(4, grid.Single(Function(g) g.DepartmentId = yearlyId).FeeStructureId)
    End Sub
End Class
