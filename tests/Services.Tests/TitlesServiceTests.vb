Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports Processors.Data
Imports Xunit

Public Class TitlesServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As TitlesService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New TitlesService(db.ConnectionString)
    End Sub

    Private Function _AddTitle(number As String, Optional makeCode As String = "FORD", Optional issueDate As Date = #3/1/2024#, Optional brandCodeId As Integer? = Nothing) As Integer
        Using context = _db.CreateContext()
            Dim title As New Title With {.TitleNumber = number, .TitleType = "ORIG", .Vin = "1FTEX" & number, .VehicleYear = 2019, .MakeCode = makeCode,
                                         .Model = "F150", .Body = "PK", .OwnerName = "Ann Lee", .IssueDate = issueDate, .BrandCodeId = brandCodeId}
            context.Titles.Add(title)
            context.SaveChanges()
            Return title.TitleId
        End Using
    End Function

    <Fact>
    Public Sub Makes_AddEditListActivateAndSearch()
        Dim make As New TitleMakeEntity With {.Code = "CHEV", .Name = "Chevrolet"}
        Assert.Empty(_service.AddMake(make))
        Assert.Contains(_service.AddMake(New TitleMakeEntity With {.Code = "chev", .Name = "Other"}), Function(v) v.PropertyName = "Code")
        Dim dodge As New TitleMakeEntity With {.Code = "DODG", .Name = "Dodge"}
        _service.AddMake(dodge)
        Assert.NotEmpty(_service.EditMake(New TitleMakeEntity With {.TitleMakeId = dodge.TitleMakeId, .Code = "CHEV", .Name = "Dodge"}))
        Assert.Empty(_service.EditMake(New TitleMakeEntity With {.TitleMakeId = dodge.TitleMakeId, .Code = "DODGE", .Name = "Dodge Trucks"}))
        Assert.Equal({"CHEV", "DODGE"}, _service.GetMakes().Select(Function(m) m.Code))
        _service.DeactivateMakes(New List(Of Integer) From {make.TitleMakeId})
        Dim search = _service.GetMakesForSearchControl(New TitlesSearchDropdownCriteria With {.IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = "(all)"})
        Assert.Equal({"(all)", "DODGE - Dodge Trucks"}, search.Select(Function(i) i.Display))
        _service.ActivateMakes(New List(Of Integer) From {make.TitleMakeId})
        Assert.True(_service.GetMakes().All(Function(m) m.Active))
        Assert.False(_service.IsTitleMakeCodeInUse("DODGE"))
        _AddTitle("900", "DODGE")
        Assert.True(_service.IsTitleMakeCodeInUse("DODGE"))
    End Sub

    <Fact>
    Public Sub MakesListFormSettings_ReadsPairsOfUserOptions()
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        For Each pair In {("titleMakes_grid_size_height", "600"), ("titleMakes_grid_size_width", "800"), ("titleMakes_grid_location_x", "10")}
            utilities.SetOption(New OptionCriteria With {.OptionKey = pair.Item1, .OptionValue = pair.Item2, .UserId = 1})
        Next
        Dim info = _service.GetTitleMakesListFormSettingsInitializationInfo(1)
        Assert.Equal({600, 800, 0}, {info.FormSizeHeight, info.FormSizeWidth, info.FormLocationXCoordinate})
    End Sub

    <Fact>
    Public Sub TitleNumbers_NextExistsAndType()
        Dim id = _AddTitle("99041")
        Assert.Equal("99042", _service.GetNextTitleNumber(False))
        Assert.Equal("00099042", _service.GetNextTitleNumber(True))
        Assert.True(_service.DoesTitleNumberExist("99041", 0))
        Assert.False(_service.DoesTitleNumberExist("99041", id))
        _service.UpdateTitleType(id, "DUP")
        Using context = _db.CreateContext()
            Assert.Equal("DUP", context.Titles.Find(id).TitleType)
        End Using
    End Sub

    <Fact>
    Public Sub Liens_ListFindTerminateAndTags()
        Dim titleId = _AddTitle("2001")
        Using context = _db.CreateContext()
            context.TitleLiens.Add(New TitleLienRecord With {.TitleId = titleId, .LienHolder = "First Bank", .LienAmount = 1500.5D, .DocumentId = 31})
            context.TitleLiens.Add(New TitleLienRecord With {.TitleId = titleId, .LienHolder = "Credit Union", .LienAmount = 99D, .DocumentId = 32})
            context.SaveChanges()
        End Using
        Assert.Equal(1500.5D, _service.GetLiens(New LienCriteria With {.TitleId = titleId, .LienHolder = "bank"}).Single().LienAmount)
        Dim open = _service.GetTitlesWithUnreleasedLiensByDocumentID(31)
        Assert.Equal("2001", open.Single().TitleNumber)
        _service.TerminateAndReleaseLiens(New LienTerminationArguments With {.Liens = open, .TerminationDocumentId = 40})
        Assert.Empty(_service.GetTitlesWithUnreleasedLiensByDocumentID(31))
        Assert.Equal(40, _service.GetLiens(New LienCriteria With {.DocumentId = 31, .IncludeReleased = True}).Single().ReleaseDocumentId.Value)
        Assert.Throws(Of ArgumentException)(Sub() _service.GetTitlesWithUnreleasedLiensByDocumentID(0))
        Assert.Equal("First Bank holds 1,500.50 by doc 2024-12 of 02/01/2024",
                     _service.ReplaceLienTags("[LIEN_HOLDER] holds [lien_amount] by doc [DOCUMENT_NUMBER] of [RECORD_DATE]", "First Bank", 1500.5D, "2024-12", #2/1/2024#))
    End Sub

    <Fact>
    Public Sub ExportTitlesFile_LinesForTheDateRange()
        _AddTitle("3001", issueDate:=#5/10/2023#)
        _AddTitle("3002", issueDate:=#7/1/2023#)
        Dim lines = _service.ExportTitlesFile(New TitlesExportCriteria With {.FromDate = #5/1/2023#, .ToDate = #5/31/2023#})
        Assert.Equal("3001|ORIG|1FTEX3001|2019|FORD|F150|PK|Ann Lee|05/10/2023", lines.Single())
    End Sub

    <Fact>
    Public Sub BrandCodesAndBodies_ListsAndUse()
        Dim brands = _service.GetBrandCodesForSelection(True)
        Assert.Equal(String.Empty, brands(0).Display)
        Dim flood = brands.Single(Function(b) b.Display = "FLD - Flood damage")
        Assert.False(_service.IsBrandCodeInUse(flood.Value))
        _AddTitle("4001", brandCodeId:=flood.Value)
        Assert.True(_service.IsBrandCodeInUse(flood.Value))
        Assert.Contains(_service.GetBodiesForSearchControl(New TitlesSearchDropdownCriteria()), Function(b) b.Value = "PK")
    End Sub

    <Fact>
    Public Sub VinCheck_StoredAndRead()
        Dim id = _AddTitle("5001")
        _service.UpdateVINReturnCode(id, VINTelligenceReturnCodes.InvalidCheckDigit)
        Dim info = _service.GetVINtelligenceInfo(id)
        Assert.Equal(VINTelligenceReturnCodes.InvalidCheckDigit, info.ReturnCode)
        Assert.NotNull(info.CheckedDate)
        Assert.Null(_service.GetVINtelligenceInfo(-1))
    End Sub

    <Fact>
    Public Sub EventLog_EntryIsStoredForTheTitle()
        _service.AddEventLog(New TitleEventLogArgs With {.TitleId = 77, .Title = "Lien released", .UserId = 1})
        Using context = _db.CreateContext()
            Assert.Equal("Lien released", context.EventLogs.Single(Function(e) e.ItemId = 77 AndAlso e.ItemType = EventItemTypes.Title).Title)
        End Using
    End Sub
End Class
