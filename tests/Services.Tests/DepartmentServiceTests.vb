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

    Private Function _AddDepartment(name As String, Optional resets As Boolean = False) As Department
        Dim department As New Department With {.Name = name, .UsesIncrementalNumbering = True, .NextAvailableDocumentNumber = 5, .ResetIncrementalAnnually = resets}
        Assert.Empty(_service.SaveDepartment(department, True))
        Return department
    End Function

    <Fact>
    Public Sub KeepDepartments()
        Dim land = _AddDepartment("Land Records")
        land.Name = "Land"
        Assert.Empty(_service.SaveDepartment(land, True))
        Assert.Equal("Land", _service.GetDepartment(land.DepartmentId).Name)
        Assert.Equal("Land", _service.GetDepartmentName(land.DepartmentId))
        Assert.Throws(Of ArgumentException)(Sub() _service.GetDepartmentName(0))
        Assert.Contains(_service.GetDepartmentsList(), Function(d) d.DepartmentId = land.DepartmentId AndAlso d.NextAvailableDocumentNumber = 5)
        Using context = _db.CreateContext()
            context.Instruments.Add(New InstrumentEntity With {.Name = "Deed", .Active = True})
            context.Instruments.Add(New InstrumentEntity With {.Name = "Old Lien", .Active = False})
            context.SaveChanges()
        End Using
        Dim info = _service.GetEditDepartmentInitializationInfo(land.DepartmentId)
        Assert.Equal("Land", info.Department.Name)
        Assert.Contains(info.Instruments, Function(i) i.Display = "Deed")
        Assert.DoesNotContain(info.Instruments, Function(i) i.Display = "Old Lien")
    End Sub

    <Fact>
    Public Sub SaveDepartment_ValidatesNameAndNumbering()
        _AddDepartment("Vital Records")
        Dim items = _service.SaveDepartment(New Department With {.Name = " vital records ", .UsesIncrementalNumbering = True, .NextAvailableDocumentNumber = 0}, True)
        Assert.Equal({"Name", "NextAvailableDocumentNumber"}, items.Select(Function(i) i.PropertyName))
        Assert.Equal("Name", _service.SaveDepartment(New Department With {.Name = ""}, True).Single().PropertyName)
        Assert.DoesNotContain(_service.GetDepartmentsList(), Function(d) d.Name.Trim() = "vital records")
    End Sub

    <Fact>
    Public Sub GetDepartmentsForSelection_ByUserAndByIds()
        Dim a = _AddDepartment("Sel A")
        Dim b = _AddDepartment("Sel B")
        Using context = _db.CreateContext()
            context.UserDepartments.Add(New UserDepartment With {.UserId = 1, .DepartmentId = b.DepartmentId})
            context.SaveChanges()
        End Using
        Dim forUser = _service.GetDepartmentsForSelection(New DepartmentCriteria With {.UserId = 1, .IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = "(any)"})
        Assert.Equal({"(any)", "Sel B"}, forUser.Select(Function(i) i.Display))
        Dim byIds = _service.GetDepartmentsForSelection(New DepartmentCriteria With {.DepartmentIDFilters = New List(Of Integer) From {a.DepartmentId}})
        Assert.Equal(a.DepartmentId, byIds.Single().Value)
        Assert.Empty(_service.GetDepartmentsForSelection(New DepartmentCriteria With {.DepartmentIDFilters = New List(Of Integer)}))
    End Sub

    <Fact>
    Public Sub DeleteDepartment_RefusedWhileDocumentsUseIt()
        Dim used = _AddDepartment("Used")
        Dim unused = _AddDepartment("Unused")
        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO documents (department_id) VALUES ({used.DepartmentId})")
            context.UserDepartments.Add(New UserDepartment With {.UserId = 1, .DepartmentId = unused.DepartmentId})
            context.SaveChanges()
        End Using
        Assert.Contains("1 document", _service.DeleteDepartmentAlongWithOptions(used.DepartmentId).Single().Message)
        Assert.Empty(_service.DeleteDepartmentAlongWithOptions(unused.DepartmentId))
        Assert.Null(_service.GetDepartment(unused.DepartmentId))
        Assert.DoesNotContain(unused.DepartmentId, New UserService(_db.ConnectionString).GetUserDepartments(1))
        Assert.Single(_service.DeleteDepartmentAlongWithOptions(unused.DepartmentId))
    End Sub

    <Fact>
    Public Sub DocumentNumbers_IncrementAndAnnualReset()
        Dim yearly = _AddDepartment("Yearly", resets:=True)
        Dim steady = _AddDepartment("Steady")
        _service.IncrementDepartmentNextAvailableDocumentNumber(yearly.DepartmentId)
        _service.IncrementDepartmentNextAvailableDocumentNumber(steady.DepartmentId)
        Assert.Equal(6, _service.GetDepartment(yearly.DepartmentId).NextAvailableDocumentNumber)
        Assert.Equal({"Yearly"}, _service.GetDepartmentsThatResetIncrementalAnnually())
        _service.ResetNextAvailableDocumentNumberForApplicableDepartments()
        Assert.Equal(1, _service.GetDepartment(yearly.DepartmentId).NextAvailableDocumentNumber)
        Assert.Equal(6, _service.GetDepartment(steady.DepartmentId).NextAvailableDocumentNumber)
    End Sub

    <Fact>
    Public Sub FeesForInstruments()
        Dim recording = _AddDepartment("Recording")
        Dim other = _AddDepartment("Other")
        Dim feeStructure As New FeeStructure With {.Name = "Standard"}
        Dim instrument As New InstrumentEntity With {.Name = "Mortgage", .Active = True}
        Using context = _db.CreateContext()
            context.FeeStructures.Add(feeStructure)
            context.Instruments.Add(instrument)
            context.SaveChanges()
            context.DepartmentInstruments.Add(New DepartmentInstrument With {.DepartmentId = recording.DepartmentId, .InstrumentId = instrument.InstrumentId, .FeeStructureId = feeStructure.FeeStructureId})
            context.SaveChanges()
        End Using
        Assert.Equal("Standard", _service.GetFeeStructureForDepartmentAndInstrument(recording.DepartmentId, instrument.InstrumentId).Name)
        Assert.Null(_service.GetFeeStructureForDepartmentAndInstrument(other.DepartmentId, instrument.InstrumentId))
        Dim grid = DirectCast(_service.GetDepartmentsForEditInstrumentFormGrid(instrument.InstrumentId), List(Of DepartmentInstrumentGridItem))
        Assert.Equal("Standard", grid.Single(Function(g) g.DepartmentId = recording.DepartmentId).FeeStructureName)
        Assert.Null(grid.Single(Function(g) g.DepartmentId = other.DepartmentId).FeeStructureId)
    End Sub
End Class
