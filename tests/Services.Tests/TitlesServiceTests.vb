Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports Processors.Data
Imports Xunit

''' <summary>
''' Every test adds its own rows to the one database the class fixture shares, so no test may assume
''' the tables are empty.
''' </summary>
Public Class TitlesServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As TitlesService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New TitlesService(db.ConnectionString)
    End Sub

    ''' <summary>
    ''' Inserts a title directly through the context, bypassing the service. All titles get the same
    ''' issue date and a VIN built from the number. It returns the generated TitleId.
    ''' </summary>
    Private Function _AddTitle(number As String, Optional makeCode As String = "FORD", Optional brandCodeId As Integer? = Nothing) As Integer
        Using context = _db.CreateContext()
            Dim title As New Title With {.TitleNumber = number, .TitleType = "ORIG", .Vin = "1FTEX" & number, .MakeCode = makeCode, .Body = "PK", .IssueDate = #3/1/2024#, .BrandCodeId = brandCodeId}
            context.Titles.Add(title)
            context.SaveChanges()
            Return title.TitleId
        End Using
    End Function

    <Fact>
    Public Sub Makes_AddEditListActivateAndSearch()
        Dim make As New TitleMakeEntity With {.Code = "CHEV", .Name = "Chevrolet"}
        ' AddMake returns its validation failures; an empty list means the make was saved and its
        ' id was filled in.
        Assert.Empty(_service.AddMake(make))
        ' "chev" clashes with the stored "CHEV", so code uniqueness ignores case, and the failure
        ' names the Code property.
        Assert.Contains(_service.AddMake(New TitleMakeEntity With {.Code = "chev", .Name = "Other"}), Function(v) v.PropertyName = "Code")
        Dim dodge As New TitleMakeEntity With {.Code = "DODG", .Name = "Dodge"}
        _service.AddMake(dodge)
        ' EditMake can change the code itself, provided the new code is still unique.
        Assert.Empty(_service.EditMake(New TitleMakeEntity With {.TitleMakeId = dodge.TitleMakeId, .Code = "DODGE", .Name = "Dodge Trucks"}))
        _service.DeactivateMakes(New List(Of Integer) From {make.TitleMakeId})
        Dim search = _service.GetMakesForSearchControl(New TitlesSearchDropdownCriteria With {.IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = "(all)"})
        ' The deactivated make is left out, and the extra item comes first. Entries display as
        ' "CODE - Name".
        Assert.Equal({"(all)", "DODGE - Dodge Trucks"}, search.Select(Function(i) i.Display))
        _service.ActivateMakes(New List(Of Integer) From {make.TitleMakeId})
        Assert.True(_service.GetMakes().All(Function(m) m.Active))
        _AddTitle("900", "DODGE")
        ' The make counts as in use once a title carries its code.
        Assert.True(_service.IsTitleMakeCodeInUse("DODGE"))
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "titleMakes_grid_size_height", .OptionValue = "600", .UserId = 1})
        ' The height option saved for user 1 still leaves FormSizeHeight at 0.
        Assert.Equal(0, _service.GetTitleMakesListFormSettingsInitializationInfo(1).FormSizeHeight)
    End Sub

    <Fact>
    Public Sub TitleNumbers_NextExistsAndType()
        Dim id = _AddTitle("99041")
        ' The next number is the highest title number plus one, padded to 8 digits: 99041 gives
        ' "00099042". The other tests' titles (900 to 5001) are all lower, so test order does not
        ' change this.
        Assert.Equal("00099042", _service.GetNextTitleNumber(True))
        ' The title whose id is passed is ignored, so a title's own number does not count as
        ' taken.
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
            context.TitleLiens.Add(New Lien With {.TitleId = titleId, .LienHolder = "First Bank", .LienAmount = 1500.5D, .DocumentId = 31})
            context.SaveChanges()
        End Using
        Dim open = _service.GetTitlesWithUnreleasedLiensByDocumentID(31)
        Assert.Equal("2001", open.Single().TitleNumber)
        ' This marks the lien released with document 40, as the two queries below show.
        _service.TerminateAndReleaseLiens(New LienTerminationArguments With {.Liens = open, .TerminationDocumentId = 40})
        ' Released liens are excluded unless IncludeReleased is set.
        Assert.Empty(_service.GetLiens(New LienCriteria With {.TitleId = titleId}))
        Assert.Equal(40, _service.GetLiens(New LienCriteria With {.DocumentId = 31, .IncludeReleased = True}).Single().ReleaseDocumentId.Value)
        ' Tag names match regardless of case ([lien_amount]). The amount is written with a
        ' thousands separator and two decimals, and the date as MM/dd/yyyy.
        Assert.Equal("First Bank holds 1,500.50 by doc 2024-12 of 02/01/2024",
                     _service.ReplaceLienTags("[LIEN_HOLDER] holds [lien_amount] by doc [DOCUMENT_NUMBER] of [RECORD_DATE]", "First Bank", 1500.5D, "2024-12", #2/1/2024#))
    End Sub

    <Fact>
    Public Sub ExportTitlesFile_LinesForTheDateRange()
        _AddTitle("3001")
        ' Fields are joined with "|" and the issue date ends the line. A one-day range with equal
        ' From and To still includes that day.
        Assert.Contains("3001|ORIG|1FTEX3001|FORD|PK|03/01/2024", _service.ExportTitlesFile(New TitlesExportCriteria With {.FromDate = #3/1/2024#, .ToDate = #3/1/2024#}))
        ' Every title here is issued 3/1/2024, so a range starting the next day finds nothing.
        Assert.Empty(_service.ExportTitlesFile(New TitlesExportCriteria With {.FromDate = #3/2/2024#}))
    End Sub

    <Fact>
    Public Sub BrandCodesAndBodies_ListsAndUse()
        Dim brands = _service.GetBrandCodesForSelection(True)
        ' Brand codes come from the fixture's data and display as "CODE - Name".
        Dim flood = brands.Single(Function(b) b.Display = "FLD - Flood damage")
        _AddTitle("4001", brandCodeId:=flood.Value)
        Assert.True(_service.IsBrandCodeInUse(flood.Value))
        ' Body values are the codes stored on titles, such as "PK".
        Assert.Contains(_service.GetBodiesForSearchControl(New TitlesSearchDropdownCriteria()), Function(b) b.Value = "PK")
    End Sub

    <Fact>
    Public Sub VinCheck_StoredAndRead()
        Dim id = _AddTitle("5001")
        _service.UpdateVINReturnCode(id, VINTelligenceReturnCodes.InvalidCheckDigit)
        Assert.Equal(VINTelligenceReturnCodes.InvalidCheckDigit, _service.GetVINtelligenceInfo(id).ReturnCode)
    End Sub

    <Fact>
    Public Sub EventLog_EntryIsStoredForTheTitle()
        ' No title row with id 77 exists; the entry is still stored under that id with ItemType
        ' Title.
        _service.AddEventLog(New TitleEventLogArgs With {.TitleId = 77, .Title = "Lien released", .UserId = 1})
        Using context = _db.CreateContext()
            Assert.Equal("Lien released", context.EventLogs.Single(Function(e) e.ItemId = 77 AndAlso e.ItemType = EventItemTypes.Title).Title)
        End Using
    End Sub
End Class
