Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.InitializationInfo
Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class DocumentServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As DocumentService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New DocumentService(db.ConnectionString)
    End Sub

    ''' <summary>Each test uses departments and years of its own, so tests sharing the database don't meet.</summary>
    Private Function _Add(number As String, departmentId As Integer, recordDate As Date, Optional pages As Integer = 1, Optional sourceId As Integer? = Nothing) As DocumentEntity
        Dim document As New DocumentEntity With {.DocumentNumber = number, .DepartmentId = departmentId, .RecordDate = recordDate, .NumberOfPages = pages, .SourceId = sourceId}
        _service.AddDocumentEntity(document, 0)
        Return document
    End Function

    Private Function _Sql(sql As FormattableString) As Integer
        Using context = _db.CreateContext()
            Return context.Database.ExecuteSql(sql)
        End Using
    End Function

    <Fact>
    Public Sub RecordAndKeep_ADocument()
        _Sql($"INSERT INTO instruments (instrument_id, name) VALUES (101, 'Deed'), (102, 'Mortgage')")
        Dim document As New DocumentEntity With {.DocumentNumber = "K-1", .DepartmentId = 11, .RecordDate = #2020-3-1#, .Notes = "note", .UccDescription = "ucc"}
        document.DocumentInstruments.Add(New DocumentInstrumentEntity With {.InstrumentId = 102, .SortOrder = 2})
        _service.AddDocumentEntity(document, 101)
        _service.AddDocumentInstrumentEntity(New DocumentInstrumentEntity With {.DocumentId = document.DocumentId, .InstrumentId = 101, .IsPrimary = True, .SortOrder = 1})
        _Sql($"INSERT INTO document_classes (document_id, name) VALUES ({document.DocumentId}, 'Land')")
        Assert.Equal("K-1", _service.GetDocumentEntity(document.DocumentId).DocumentNumber)
        Assert.Equal(document.DocumentId, _service.GetDocument("K-1", 11).DocumentId)
        Assert.Null(_service.GetDocument("K-1", 12))
        Assert.Equal(2, _service.GetDocumentEntityByNumber("K-1", Nothing, True).DocumentInstruments.Count)
        Assert.Empty(_service.GetDocumentEntityByNumber("K-1", 11, False).DocumentInstruments)
        Assert.Equal("Deed", _service.GetPrimaryDocumentInstrumentEntity(document.DocumentId, True).Instrument.Name)
        Assert.Equal(11, _service.GetDepartmentID(document.DocumentId))
        Assert.Equal("Land", _service.GetDocumentClasses(document.DocumentId).Single().Name)
        Assert.Equal("note", _service.GetDocumentNotes(document.DocumentId))
        Assert.Equal("ucc", _service.GetUCCDescription(document.DocumentId))
        _service.UpdateFileNumber(document.DocumentId, "F7")
        _service.UpdateDocumentReturnToSelectionName(document.DocumentId, "Title Co")
        _service.UpdateLastModifiedDateToNow(document.DocumentId)
        Dim stored = _service.GetDocumentEntity(document.DocumentId)
        Assert.Equal("F7", stored.FileNumber)
        Assert.Equal("Title Co", stored.ReturnToSelectionName)
        Assert.InRange(stored.LastModifiedDate.Value, Now.AddMinutes(-1), Now.AddMinutes(1))
        _service.RemoveDocument(document.DocumentId)
        Assert.False(_service.DoesDocumentExist(document.DocumentId))
        Assert.Null(_service.GetPrimaryDocumentInstrumentEntity(document.DocumentId, False))
    End Sub

    <Fact>
    Public Sub FindDocuments_ByNumberDateDepartmentAndPackage()
        Dim first = _Add("2021-0001", 21, #2021-2-1 09:30#, 3)
        Dim second = _Add("2021-0002", 21, #2021-2-2#)
        Dim other = _Add("2021-0002", 22, #2021-2-3#)
        _Sql($"UPDATE documents SET book = '7', page = '12', e_package_number = 'P9', e_package_sequence = 2, e_vendor_id = 4 WHERE document_id = {first.DocumentId}")
        Assert.True(_service.DoesDocumentExist("2021-0001", "7", "12", Nothing))
        Assert.False(_service.DoesDocumentExist("2021-0001", "7", "13", Nothing))
        Assert.True(_service.DoesDocumentExist("2021-0002", 22))
        Assert.Equal(CLng(first.DocumentId), _service.GetDocumentIdByNumber("2021-0001"))
        Assert.Equal(CLng(other.DocumentId), _service.GetDocumentIdByNumberAndDepartment("2021-0002", 22))
        Assert.Equal("2021-0002", _service.GetDocumentNumberForDocumentID(second.DocumentId))
        Assert.True(_service.IsDocumentNumberInUseForDepartment("2021-0001", 21))
        Assert.False(_service.IsDocumentNumberInUseForDepartment("2021-0001", 22))
        Assert.Throws(Of ArgumentException)(Function() _service.IsDocumentNumberInUseForDepartment("2021-0001", 0))
        Assert.Equal(first.DocumentId, _service.GetPreviousDocumentIdByDocumentNumber(New PreviousDocumentCriteria With {.CurrentDocumentNumber = "2021-0002", .DepartmentId = 21}))
        Assert.Equal({first.DocumentId, second.DocumentId}, _service.GetDocumentIds(New GetDocumentIdsCriteria With {.DepartmentId = 21}))
        Dim withNumbers = _service.GetDocumentIdsWithNumbers(New DocumentSearchCriteria(Of MinimalDocumentSearchResult) With {.DocumentNumber = "2021-", .DepartmentIds = New List(Of Integer) From {22}})
        Assert.Equal(other.DocumentId, withNumbers.Single().DocumentId)
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "use_long_time_format", .OptionValue = "1"})
        Dim grid = _service.GetDocumentsForDocumentGrids(New DocumentSearchCriteria(Of DocumentsGridDocumentQueryableItem) With {.DocumentIds = New List(Of Integer) From {first.DocumentId}})
        Assert.Equal("02/01/2021 09:30:00 AM", grid.Single().RecordDate)
        Assert.Equal(2, _service.GetDocumentsByDateDepartment(#2021-2-1#, #2021-2-2#, New List(Of Integer) From {21, 22}).Count())
        Assert.Equal(2, _service.GetDocumentIdNumberRecordDateForDepartment(21).Count)
        Assert.Equal(CLng(first.DocumentId), _service.GetDocumentIDForEPackageAndSequence("P9", 2, 4))
        Assert.Equal(0L, _service.GetDocumentIDForEPackageAndSequence("P9", 3, 4))
        Assert.Equal(3, _service.GetPagesInDocument("2021-0001", 21))
    End Sub

    <Fact>
    Public Sub RecordingFigures_CountYearsAndVolumeBySource()
        _Sql($"INSERT INTO sources (source_id, name) VALUES (301, 'Counter'), (302, 'Mail')")
        _Add("F-1", 31, #1901-5-1#, sourceId:=301)
        _Add("F-2", 31, #1902-5-1#, sourceId:=301)
        _Add("F-3", 31, #1902-6-1#, sourceId:=302)
        Dim criteria As New DocumentsRecordedCriteria With {.StartDate = #1902-1-1#, .EndDate = #1902-12-31#, .DepartmentIds = New List(Of Integer) From {31}}
        Assert.Equal(2, _service.GetDocumentsRecordedCount(criteria))
        Assert.Equal(#1901-5-1#, _service.GetEarliestDocumentRecordedDate())
        Dim years = _service.GetRecordingYearsForSelection()
        Assert.Contains(years, Function(y) y.Value = 1902 AndAlso y.Display = "1902")
        Dim volume = _service.GetRecordingVolumeBySourceChartData(New RecordingVolumeBySourceCriteria With {.StartDate = #1901-1-1#, .EndDate = #1902-12-31#, .DepartmentIds = New List(Of Integer) From {31}})
        Assert.Equal(2, volume.Single(Function(p) p.SourceName = "Counter").DocumentCount)
        Assert.Equal(1, volume.Single(Function(p) p.SourceName = "Mail").DocumentCount)
    End Sub

    <Fact>
    Public Sub Export_DocumentsNdrinAndExtract()
        Dim withImage = _Add("E-1", 41, #2022-1-5#)
        Dim privateOnly = _Add("E-2", 41, #2022-1-6#)
        _Sql($"INSERT INTO images (document_id, page_number, is_private) VALUES ({withImage.DocumentId}, 1, false), ({privateOnly.DocumentId}, 1, true)")
        _Sql($"INSERT INTO parties (document_id, party_type, name, sort_order) VALUES ({withImage.DocumentId}, {CInt(PartyTypes.Grantor)}, 'SMITH JOHN', 1), ({withImage.DocumentId}, {CInt(PartyTypes.Grantee)}, 'DOE JANE', 1)")
        Dim criteria As New DocumentExportCriteria With {.DepartmentId = 41}
        Assert.Equal(2, _service.GetDocumentsForExport(criteria).Count)
        Dim ndrin = _service.GetDocumentsForNDRINExport(criteria)
        Assert.Equal("E-1", ndrin.Single().DocumentNumber)
        Assert.Equal(1, ndrin.Single().ImageCount)
        Dim extract = _service.GetDocumentForExtract(withImage.DocumentId)
        Assert.Equal({"SMITH JOHN"}, extract.Grantors)
        Assert.Equal({"DOE JANE"}, extract.Grantees)
        Assert.Single(extract.Images)
        Assert.Null(_service.GetDocumentForExtract(-1))
        Assert.Throws(Of ArgumentNullException)(Function() _service.GetDocumentsForExport(Nothing))
    End Sub

    <Fact>
    Public Sub RelatedDocuments_AddCheckRemoveAndSvqSource()
        Dim parent = _Add("R-1", 51, #2023-1-1#, sourceId:=7)
        Dim svq = _Add("R-1-SVQ", 51, #2023-1-1#)
        _service.AddRelatedDocumentEntity(New RelatedDocumentEntity With {.DocumentId = parent.DocumentId, .RelatedId = svq.DocumentId, .RelatedDocumentNumber = "R-1-SVQ"})
        Assert.True(_service.RelatedExists(parent.DocumentId, svq.DocumentId))
        Assert.False(_service.RelatedExists(svq.DocumentId, parent.DocumentId))
        _service.RemoveRelatedDocumentRecord(parent.DocumentId, "R-1-SVQ")
        Assert.False(_service.RelatedExists(parent.DocumentId, svq.DocumentId))
        _service.UpdateSVQSourceFromParentDocument(parent.DocumentId, "R-1-SVQ")
        Assert.Equal(7, _service.GetDocumentEntity(svq.DocumentId).SourceId)
    End Sub

    <Fact>
    Public Sub BookTypes_SaveValidateListDeleteAndLabels()
        Assert.Equal("Book", _service.GetBookLabel())
        Assert.Equal("Page", _service.GetPageLabel())
        Assert.Equal("Vol/Cert", _service.GetVolCertLabel())
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "book_label", .OptionValue = "Liber"})
        Dim invalid = _service.SaveBookType(New BookType With {.AutoBook = True}, True)
        Assert.Equal(4, invalid.Count)
        Assert.Contains(invalid, Function(v) v.Message = "A Liber type name is required.")
        Dim official As New BookType With {.Name = "Official", .AutoBook = True, .CurrentBook = "12", .NextAvailablePage = 1, .MaxPages = 500}
        Assert.Empty(_service.SaveBookType(official, True))
        Assert.NotEmpty(_service.SaveBookType(New BookType With {.Name = "Official"}, True))
        Dim plats As New BookType With {.Name = "Plats"}
        _service.SaveBookType(plats, False)
        Assert.Equal("12", _service.GetBookType(official.BookTypeId).CurrentBook)
        Assert.Equal({"Official", "Plats"}, _service.GetBookTypesList().Select(Function(b) b.Name))
        Dim items = _service.GetBookTypeComboBoxItems(New BookTypeCriteria With {.IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = "(all)"})
        Assert.Equal({"(all)", "Official", "Plats"}, items.Select(Function(i) i.Display))
        Assert.True(_service.HasAnyAutoBook())
        _service.DeleteBookType(official.BookTypeId)
        Assert.Null(_service.GetBookType(official.BookTypeId))
        Assert.False(_service.HasAnyAutoBook())
    End Sub

    <Fact>
    Public Sub AutoRoll_NextBookWhenPagesOverrun()
        Dim fits = _service.GetBookTypeAutoRollInfo("12", "", 495, True, False, 500, 6, IncrementTypes.Numeric)
        Assert.Equal({"12", "495", "False"}, {fits.BookNumber, fits.PageNumber, fits.RolledOver.ToString()})
        Dim rolled = _service.GetBookTypeAutoRollInfo("B009", "", 498, True, False, 500, 6, IncrementTypes.Numeric)
        Assert.Equal({"B010", "1", "7"}, {rolled.BookNumber, rolled.PageNumber, rolled.NextAvailablePage.ToString()})
        Assert.Equal("AA", _service.GetBookTypeAutoRollInfo("Z", "", 498, True, False, 500, 6, IncrementTypes.Alphabetic).BookNumber)
        Assert.False(_service.GetBookTypeAutoRollInfo("12", "", 498, True, True, 500, 6, IncrementTypes.Numeric).RolledOver)
    End Sub

    <Fact>
    Public Sub SourcesAndReturnMethods_UpdateListValidate()
        _service.UpdateSourcesAndReturnMethods(New List(Of DocumentSource) From {New DocumentSource With {.Name = "Walk-in"}, New DocumentSource With {.Name = "eRecording"}},
                                               New List(Of DocumentReturnMethod) From {New DocumentReturnMethod With {.Name = "Mail"}})
        Dim walkIn = _service.GetSources().Single(Function(s) s.Name = "Walk-in")
        Assert.Equal("Walk-in", _service.GetSourceName(walkIn.SourceId))
        Dim mail = _service.GetReturnMethods().Single()
        Assert.Equal("Mail", _service.GetReturnMethodName(mail.ReturnMethodId))
        _service.UpdateSourcesAndReturnMethods(New List(Of DocumentSource) From {walkIn},
                                               New List(Of DocumentReturnMethod) From {mail, New DocumentReturnMethod With {.Name = "Pick up", .SourceId = walkIn.SourceId}})
        Assert.Equal({"Walk-in"}, _service.GetSources().Select(Function(s) s.Name))
        Dim selection = _service.GetReturnMethodsForSelection(New ReturnMethodCriteria With {.SourceId = walkIn.SourceId, .IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = ""})
        Assert.Equal({"", "Mail", "Pick up"}, selection.Select(Function(i) i.Display))
        Assert.Single(_service.GetReturnMethodsForSelection(New ReturnMethodCriteria With {.SourceId = -5}))
        Assert.NotEmpty(_service.ValidateDocumentSource(New DocumentSource With {.Name = "Walk-in"}))
        Assert.Empty(_service.ValidateDocumentSource(walkIn))
        Assert.NotEmpty(_service.ValidateReturnMethod(New DocumentReturnMethod With {.Name = " "}))
        Assert.Empty(_service.ValidateReturnMethod(New DocumentReturnMethod With {.Name = "Courier"}))
    End Sub

    <Fact>
    Public Sub DocumentImages_CountsPathsAndPrivacy()
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "resource_path", .OptionValue = "/data/images"})
        Dim open = _Add("I-1", 61, #2024-1-1#)
        Dim closed = _Add("I-2", 61, #2024-1-1#)
        _Sql($"INSERT INTO images (document_id, page_number, relative_path, file_name, is_private) VALUES ({open.DocumentId}, 1, '2024/01', 'a.tif', false), ({open.DocumentId}, 2, '2024/01', 'b.tif', true), ({closed.DocumentId}, 1, '2024/01', 'c.tif', true)")
        Dim both = New List(Of Integer) From {open.DocumentId, closed.DocumentId}
        Dim publicImages = _service.GetDocumentImagesForDocuments(New GetDocumentImagesCriteria With {.DocumentIds = both})
        Assert.Equal(IO.Path.Combine("/data/images", "2024/01", "a.tif"), publicImages.Single().FullPath)
        Assert.Equal(3, _service.GetTotalImageCountForDocuments(both, True))
        Assert.Equal(1, _service.GetTotalImageCountForDocuments(both, False))
        Assert.True(_service.DoDocumentsContainOnlyPrivateImages(New List(Of Integer) From {closed.DocumentId}))
        Assert.False(_service.DoDocumentsContainOnlyPrivateImages(both))
        Assert.True(_service.DoDocumentsContainAnyPrivateImages(both))
        Assert.False(_service.DoDocumentsContainAnyPrivateImages(New List(Of Integer) From {-1}))
    End Sub

    <Fact>
    Public Sub AssessorNumbers_ByDocumentAndId()
        Dim document = _Add("A-1", 71, #2024-2-1#)
        _Sql($"INSERT INTO assessor_numbers (document_id, number) VALUES ({document.DocumentId}, '12-34'), ({document.DocumentId}, '56-78')")
        Dim numbers = _service.GetAssessorNumbersByDocumentId(New AssessorNumberCriteria With {.DocumentId = document.DocumentId})
        Assert.Equal({"12-34", "56-78"}, numbers.Select(Function(n) n.Number))
        Assert.Equal(numbers(1).AssessorNumberId, _service.GetAssessorNumberID("56-78", document.DocumentId))
        Assert.Equal(0, _service.GetAssessorNumberID("99", document.DocumentId))
    End Sub

    <Fact>
    Public Sub WhereADocumentStands_ReceiptQueuesIDocAndReleases()
        Dim document = _Add("S-1", 81, #2024-3-1#)
        Dim loose = _Add("S-2", 81, #2024-3-1#)
        _Sql($"UPDATE documents SET flagged_for_i_doc = true, pt55sequence_number = 'PT-9', released_by = 'clerk' WHERE document_id = {document.DocumentId}")
        _Sql($"INSERT INTO receipts (receipt_id, receipt_number) VALUES (801, 'R-801')")
        _Sql($"INSERT INTO receipt_items (receipt_id, document_id) VALUES (801, {document.DocumentId})")
        _Sql($"INSERT INTO print_queues (print_queue_id, is_public) VALUES (801, true)")
        _Sql($"INSERT INTO print_queue_items (print_queue_id, document_id) VALUES (801, {document.DocumentId})")
        Assert.Equal("R-801", _service.IsDocumentAssociatedWithReceipt(document.DocumentId))
        Assert.Equal("", _service.IsDocumentAssociatedWithReceipt(loose.DocumentId))
        Assert.True(_service.IsDocumentFlaggedForIDoc(document.DocumentId))
        Assert.False(_service.IsDocumentFlaggedForIDoc(loose.DocumentId))
        Assert.True(_service.IsDocumentInPublicPrintQueue(document.DocumentId))
        Assert.False(_service.IsDocumentInPublicPrintQueue(loose.DocumentId))
        Assert.True(_service.IsAnyReceiptDocumentInPublicPrintQueue(801))
        Assert.False(_service.IsAnyReceiptDocumentInPublicPrintQueue(802))
        Assert.True(_service.IsPT55SequenceNumberUsed("PT-9", loose.DocumentId))
        Assert.False(_service.IsPT55SequenceNumberUsed("PT-9", document.DocumentId))
        _service.ClearReleasedByOnDocuments(New List(Of String) From {"S-1"})
        Assert.Null(_service.GetDocumentEntity(document.DocumentId).ReleasedBy)
    End Sub

    <Fact>
    Public Sub ScreenSetup_DocumentFormOptionsRoundTrip()
        Assert.Null(_service.GetDocumentFormInitializationInfo(1).ImagePaneWidth)
        _service.SaveDocumentFormDisplayOptions(New DocumentFormInitializationInfo With {.ImagePaneWidth = 350, .IndexPaneWidth = 200, .ThumbnailViewOpened = True}, 1)
        Dim info = _service.GetDocumentFormInitializationInfo(1)
        Assert.Equal({350, 200}, {info.ImagePaneWidth.Value, info.IndexPaneWidth.Value})
        Assert.True(info.ThumbnailViewOpened)
    End Sub

    <Fact>
    Public Sub ScreenSetup_ReturnDocumentsForm_CleansStaleDepartment()
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        _Sql($"INSERT INTO departments (department_id, name) VALUES (901, 'Recording'), (902, 'Vitals')")
        _Sql($"INSERT INTO user_departments (user_id, department_id) VALUES (1, 901)")
        _Sql($"INSERT INTO instrument_groups (name) VALUES ('Deeds')")
        utilities.SetOption(New OptionCriteria With {.OptionKey = "ea_service_type", .OptionValue = "Orion"})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "orion_service_url", .OptionValue = "http://localhost/orion"})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "orion_service_siteid", .OptionValue = "S1"})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "rtn_doc_state", .OptionValue = "cboDepartments=Vitals|txtFind=1", .UserId = 1})
        Dim info = _service.GetReturnDocumentFormInitializationInfo(1)
        Assert.Equal(AssessorServiceTypes.Orion, info.AssessorServiceType)
        Assert.True(info.IsAssesorServiceDefined)
        Assert.Equal({"", "Recording"}, info.Departments.Select(Function(d) d.Display))
        Assert.Equal("cboDepartments=|txtFind=1", info.ControlState)
        Assert.Equal("Deeds", info.InstrumentGroups.Single().Display)
        Assert.Equal("S1", info.OrionSiteID)
        Assert.Equal(1, info.SystemUserId)
    End Sub

    <Fact>
    Public Sub Resync_CountsOrResetsAndLogs()
        Dim document = _Add("Y-1", 91, #1990-4-4#)
        Dim criteria As New DocumentResyncCriteria With {.RecordDateStart = #1990-4-1#, .RecordDateEnd = #1990-4-30#, .CountOnly = True, .Reason = "resend"}
        Assert.Equal(1, _service.FlagItemsForResyncing(criteria).Count)
        Assert.Null(_service.GetDocumentEntity(document.DocumentId).LastModifiedDate)
        criteria.CountOnly = False
        Assert.Equal(1, _service.FlagItemsForResyncing(criteria).Count)
        Assert.NotNull(_service.GetDocumentEntity(document.DocumentId).LastModifiedDate)
        Using context = _db.CreateContext()
            Dim logged = context.EventLogs.Single(Function(e) e.ItemId = document.DocumentId AndAlso e.ItemType = EventItemTypes.Document)
            Assert.Equal({"Modified", "resend"}, {logged.Title, logged.Details})
        End Using
    End Sub

    <Fact>
    Public Sub Truncate_EmptiesDocumentsAndChildren()
        Dim document = _Add("T-1", 99, #2025-1-1#)
        _Sql($"INSERT INTO images (document_id, page_number) VALUES ({document.DocumentId}, 1)")
        Assert.StartsWith("Removed ", _service.TruncateDocumentDataWithChildren())
        Assert.False(_service.DoesDocumentExist(document.DocumentId))
        Assert.Equal(0, _service.GetTotalImageCountForDocuments(New List(Of Integer) From {document.DocumentId}, True))
    End Sub
End Class
