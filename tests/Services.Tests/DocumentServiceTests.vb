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

    ''' <summary>Each test keeps to departments and years of its own: the tests share the database.</summary>
    Private Function _Add(number As String, departmentId As Integer, recordDate As Date, Optional sourceId As Integer? = Nothing) As Integer
        Dim document As New DocumentEntity With {.DocumentNumber = number, .DepartmentId = departmentId, .RecordDate = recordDate, .NumberOfPages = 3, .SourceId = sourceId}
        _service.AddDocumentEntity(document, 0)
        Return document.DocumentId
    End Function

    Private Sub _Sql(sql As FormattableString)
        Using context = _db.CreateContext()
            context.Database.ExecuteSql(sql)
        End Using
    End Sub

    Private Sub _SetOption(key As String, value As String, Optional userId As Integer? = Nothing)
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = key, .OptionValue = value, .UserId = userId})
    End Sub

    <Fact>
    Public Sub RecordAndKeep_ADocument()
        _Sql($"INSERT INTO instruments (instrument_id, name) VALUES (101, 'Deed'), (102, 'Lien')")
        Dim document As New DocumentEntity With {.DocumentNumber = "K-1", .DepartmentId = 11, .Notes = "note", .UccDescription = "ucc"}
        document.DocumentInstruments.Add(New DocumentInstrumentEntity With {.InstrumentId = 102, .SortOrder = 2})
        _service.AddDocumentEntity(document, 101)
        Dim id As Integer = document.DocumentId
        _service.AddDocumentInstrumentEntity(New DocumentInstrumentEntity With {.DocumentId = id, .InstrumentId = 101, .IsPrimary = True, .SortOrder = 1})
        _Sql($"INSERT INTO document_classes (document_id, name) VALUES ({id}, 'Land')")
        Assert.Equal(id, _service.GetDocument("K-1", 11).DocumentId)
        Assert.Null(_service.GetDocument("K-1", 12))
        Assert.Equal(2, _service.GetDocumentEntityByNumber("K-1", Nothing, True).DocumentInstruments.Count)
        Assert.Equal("Deed", _service.GetPrimaryDocumentInstrumentEntity(id, True).Instrument.Name)
        Assert.Equal({"11", "Land", "note", "ucc"}, {_service.GetDepartmentID(id).ToString(), _service.GetDocumentClasses(id).Single().Name, _service.GetDocumentNotes(id), _service.GetUCCDescription(id)})
        _service.UpdateFileNumber(id, "F7")
        _service.UpdateDocumentReturnToSelectionName(id, "Title Co")
        _service.UpdateLastModifiedDateToNow(id)
        Dim stored = _service.GetDocumentEntity(id)
        Assert.Equal({"F7", "Title Co"}, {stored.FileNumber, stored.ReturnToSelectionName})
        Assert.NotNull(stored.LastModifiedDate)
        _service.RemoveDocument(id)
        Assert.False(_service.DoesDocumentExist(id))
        Assert.Null(_service.GetPrimaryDocumentInstrumentEntity(id, False))
    End Sub

    <Fact>
    Public Sub FindDocuments_ByNumberDateDepartmentAndPackage()
        Dim first = _Add("2021-1", 21, #2021-2-1 09:30#)
        Dim second = _Add("2021-2", 21, #2021-2-2#)
        Dim other = _Add("2021-2", 22, #2021-2-3#)
        _Sql($"UPDATE documents SET book = '7', page = '12', e_package_number = 'P9', e_package_sequence = 2, e_vendor_id = 4 WHERE document_id = {first}")
        Assert.True(_service.DoesDocumentExist("2021-1", "7", "12", Nothing))
        Assert.False(_service.DoesDocumentExist("2021-1", "7", "13", Nothing))
        Assert.True(_service.DoesDocumentExist("2021-2", 22))
        Assert.Equal({first, other}, {_service.GetDocumentIdByNumber("2021-1"), _service.GetDocumentIdByNumberAndDepartment("2021-2", 22)})
        Assert.Equal("2021-2", _service.GetDocumentNumberForDocumentID(second))
        Assert.False(_service.IsDocumentNumberInUseForDepartment("2021-1", 22))
        Assert.Throws(Of ArgumentException)(Function() _service.IsDocumentNumberInUseForDepartment("2021-1", 0))
        Assert.Equal(first, _service.GetPreviousDocumentIdByDocumentNumber(New PreviousDocumentCriteria With {.CurrentDocumentNumber = "2021-2", .DepartmentId = 21}))
        Assert.Equal({first, second}, _service.GetDocumentIds(New GetDocumentIdsCriteria With {.DepartmentId = 21}))
        Assert.Equal(other, _service.GetDocumentIdsWithNumbers(New DocumentSearchCriteria(Of MinimalDocumentSearchResult) With {.DocumentNumber = "2021-", .DepartmentIds = New List(Of Integer) From {22}}).Single().DocumentId)
        _SetOption("use_long_time_format", "1")
        Dim grid = _service.GetDocumentsForDocumentGrids(New DocumentSearchCriteria(Of DocumentsGridDocumentQueryableItem) With {.DocumentIds = New List(Of Integer) From {first}})
        Assert.Equal("02/01/2021 09:30:00 AM", grid.Single().RecordDate)
        Assert.Equal(2, _service.GetDocumentsByDateDepartment(#2021-2-1#, #2021-2-2#, New List(Of Integer) From {21, 22}).Count())
        Assert.Equal(2, _service.GetDocumentIdNumberRecordDateForDepartment(21).Count)
        Assert.Equal(CLng(first), _service.GetDocumentIDForEPackageAndSequence("P9", 2, 4))
        Assert.Equal(3, _service.GetPagesInDocument("2021-1", 21))
    End Sub

    <Fact>
    Public Sub RecordingFigures_CountYearsAndVolumeBySource()
        _Sql($"INSERT INTO sources (source_id, name) VALUES (301, 'Counter'), (302, 'Mail')")
        _Add("F-1", 31, #1901-5-1#, 301)
        _Add("F-2", 31, #1902-5-1#, 301)
        _Add("F-3", 31, #1902-6-1#, 302)
        Dim departments As New List(Of Integer) From {31}
        Assert.Equal(2, _service.GetDocumentsRecordedCount(New DocumentsRecordedCriteria With {.StartDate = #1902-1-1#, .EndDate = #1902-12-31#, .DepartmentIds = departments}))
        Assert.Equal(#1901-5-1#, _service.GetEarliestDocumentRecordedDate())
        Assert.Contains(_service.GetRecordingYearsForSelection(), Function(y) y.Value = 1902 AndAlso y.Display = "1902")
        Dim volume = _service.GetRecordingVolumeBySourceChartData(New RecordingVolumeBySourceCriteria With {.DepartmentIds = departments})
        Assert.Equal({"Counter 2", "Mail 1"}, volume.Select(Function(p) $"{p.SourceName} {p.DocumentCount}"))
    End Sub

    <Fact>
    Public Sub Export_DocumentsNdrinAndExtract()
        Dim withImage = _Add("E-1", 41, #2022-1-5#)
        Dim privateOnly = _Add("E-2", 41, #2022-1-6#)
        _Sql($"INSERT INTO images (document_id, page_number, is_private) VALUES ({withImage}, 1, false), ({privateOnly}, 1, true)")
        _Sql($"INSERT INTO parties (document_id, party_type, last_name, first_name) VALUES ({withImage}, {CInt(PartyTypes.Grantor)}, 'SMITH', 'JOHN'), ({withImage}, {CInt(PartyTypes.Grantee)}, 'DOE', '')")
        Dim criteria As New DocumentExportCriteria With {.DepartmentId = 41}
        Assert.Equal(2, _service.GetDocumentsForExport(criteria).Count)
        Assert.Equal("E-1 1", _service.GetDocumentsForNDRINExport(criteria).Select(Function(d) $"{d.DocumentNumber} {d.ImageCount}").Single())
        Dim extract = _service.GetDocumentForExtract(withImage)
        Assert.Equal({"SMITH, JOHN", "DOE"}, extract.Grantors.Concat(extract.Grantees))
        Assert.Single(extract.Images)
        Assert.Throws(Of ArgumentNullException)(Function() _service.GetDocumentsForExport(Nothing))
    End Sub

    <Fact>
    Public Sub RelatedDocuments_AddCheckRemoveAndSvqSource()
        Dim parent = _Add("R-1", 51, #2023-1-1#, 7)
        Dim svq = _Add("R-1-SVQ", 51, #2023-1-1#)
        _service.AddRelatedDocumentEntity(New RelatedDocumentEntity With {.DocumentId = parent, .RelatedId = svq, .RelatedDocumentNumber = "R-1-SVQ"})
        Assert.True(_service.RelatedExists(parent, svq))
        Assert.False(_service.RelatedExists(svq, parent))
        _service.RemoveRelatedDocumentRecord(parent, "R-1-SVQ")
        Assert.False(_service.RelatedExists(parent, svq))
        _service.UpdateSVQSourceFromParentDocument(parent, "R-1-SVQ")
        Assert.Equal(7, _service.GetDocumentEntity(svq).SourceId)
    End Sub

    <Fact>
    Public Sub BookTypes_SaveValidateListDeleteAndLabels()
        Assert.Equal({"Book", "Page", "Vol/Cert"}, {_service.GetBookLabel(), _service.GetPageLabel(), _service.GetVolCertLabel()})
        _SetOption("book_label", "Liber")
        Dim invalid = _service.SaveBookType(New BookType With {.AutoBook = True}, True)
        Assert.Equal(4, invalid.Count)
        Assert.Equal("A Liber type name is required.", invalid(0).Message)
        Dim official As New BookType With {.Name = "Official", .AutoBook = True, .CurrentBook = "12", .NextAvailablePage = 1, .MaxPages = 500}
        Assert.Empty(_service.SaveBookType(official, True))
        Assert.NotEmpty(_service.SaveBookType(New BookType With {.Name = "Official"}, True))
        _service.SaveBookType(New BookType With {.Name = "Plats"}, False)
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
        Assert.Equal("12 495 False", $"{fits.BookNumber} {fits.PageNumber} {fits.RolledOver}")
        Dim rolled = _service.GetBookTypeAutoRollInfo("B009", "", 498, True, False, 500, 6, IncrementTypes.Numeric)
        Assert.Equal("B010 1 7", $"{rolled.BookNumber} {rolled.PageNumber} {rolled.NextAvailablePage}")
        Assert.Equal("AA", _service.GetBookTypeAutoRollInfo("Z", "", 498, True, False, 500, 6, IncrementTypes.Alphabetic).BookNumber)
        Assert.False(_service.GetBookTypeAutoRollInfo("12", "", 498, True, True, 500, 6, IncrementTypes.Numeric).RolledOver)
    End Sub

    <Fact>
    Public Sub SourcesAndReturnMethods_UpdateListValidate()
        _service.UpdateSourcesAndReturnMethods(New List(Of DocumentSource) From {New DocumentSource With {.Name = "Walk-in"}, New DocumentSource With {.Name = "Fax"}},
                                               New List(Of DocumentReturnMethod) From {New DocumentReturnMethod With {.Name = "Mail"}})
        Dim walkIn = _service.GetSources().Single(Function(s) s.Name = "Walk-in")
        Dim mail = _service.GetReturnMethods().Single()
        Assert.Equal({"Walk-in", "Mail"}, {_service.GetSourceName(walkIn.SourceId), _service.GetReturnMethodName(mail.ReturnMethodId)})
        _service.UpdateSourcesAndReturnMethods(New List(Of DocumentSource) From {walkIn},
                                               New List(Of DocumentReturnMethod) From {mail, New DocumentReturnMethod With {.Name = "Pick up", .SourceId = walkIn.SourceId}})
        Assert.Equal({"Walk-in"}, _service.GetSources().Select(Function(s) s.Name))
        Dim selection = _service.GetReturnMethodsForSelection(New ReturnMethodCriteria With {.SourceId = walkIn.SourceId, .IncludeAdditionalItemFirst = True})
        Assert.Equal({"", "Mail", "Pick up"}, selection.Select(Function(i) i.Display))
        Assert.NotEmpty(_service.ValidateDocumentSource(New DocumentSource With {.Name = "Walk-in"}))
        Assert.Empty(_service.ValidateDocumentSource(walkIn))
        Assert.NotEmpty(_service.ValidateReturnMethod(New DocumentReturnMethod With {.Name = " "}))
    End Sub

    <Fact>
    Public Sub DocumentImages_CountsPathsAndPrivacy()
        _SetOption("resource_path", "/data")
        Dim open = _Add("I-1", 61, #2024-1-1#)
        Dim closed = _Add("I-2", 61, #2024-1-1#)
        _Sql($"INSERT INTO images (document_id, page_number, relative_path, file_name, is_private) VALUES ({open}, 1, '24', 'a.tif', false), ({open}, 2, '24', 'b.tif', true), ({closed}, 1, '24', 'c.tif', true)")
        Dim both As New List(Of Integer) From {open, closed}
        Assert.Equal(IO.Path.Combine("/data", "24", "a.tif"), _service.GetDocumentImagesForDocuments(New GetDocumentImagesCriteria With {.DocumentIds = both}).Single().FullPath)
        Assert.Equal({3, 1}, {_service.GetTotalImageCountForDocuments(both, True), _service.GetTotalImageCountForDocuments(both, False)})
        Assert.True(_service.DoDocumentsContainOnlyPrivateImages(New List(Of Integer) From {closed}))
        Assert.False(_service.DoDocumentsContainOnlyPrivateImages(both))
        Assert.True(_service.DoDocumentsContainAnyPrivateImages(both))
    End Sub

    <Fact>
    Public Sub AssessorNumbers_ByDocumentAndId()
        Dim document = _Add("A-1", 71, #2024-2-1#)
        _Sql($"INSERT INTO assessor_numbers (document_id, number) VALUES ({document}, '12-34'), ({document}, '56-78')")
        Dim numbers = _service.GetAssessorNumbersByDocumentId(New AssessorNumberCriteria With {.DocumentId = document})
        Assert.Equal({"12-34", "56-78"}, numbers.Select(Function(n) n.Number))
        Assert.Equal(numbers(1).AssessorNumberId, _service.GetAssessorNumberID("56-78", document))
        Assert.Equal(0, _service.GetAssessorNumberID("99", document))
    End Sub

    <Fact>
    Public Sub WhereADocumentStands_ReceiptQueuesIDocAndReleases()
        Dim document = _Add("S-1", 81, #2024-3-1#)
        Dim loose = _Add("S-2", 81, #2024-3-1#)
        _Sql($"UPDATE documents SET flagged_for_i_doc = true, pt55sequence_number = 'PT-9', released_by = 'clerk' WHERE document_id = {document}")
        _Sql($"INSERT INTO receipts (receipt_id, receipt_number) VALUES (801, 'R-801')")
        _Sql($"INSERT INTO receipt_items (receipt_id, document_id) VALUES (801, {document})")
        _Sql($"INSERT INTO print_queues (print_queue_id, is_public) VALUES (801, true)")
        _Sql($"INSERT INTO print_queue_items (print_queue_id, document_id) VALUES (801, {document})")
        Assert.Equal({"R-801", ""}, {_service.IsDocumentAssociatedWithReceipt(document), _service.IsDocumentAssociatedWithReceipt(loose)})
        Assert.Equal({True, False}, {_service.IsDocumentFlaggedForIDoc(document), _service.IsDocumentFlaggedForIDoc(loose)})
        Assert.Equal({True, False}, {_service.IsDocumentInPublicPrintQueue(document), _service.IsDocumentInPublicPrintQueue(loose)})
        Assert.Equal({True, False}, {_service.IsAnyReceiptDocumentInPublicPrintQueue(801), _service.IsAnyReceiptDocumentInPublicPrintQueue(802)})
        Assert.Equal({True, False}, {_service.IsPT55SequenceNumberUsed("PT-9", loose), _service.IsPT55SequenceNumberUsed("PT-9", document)})
        _service.ClearReleasedByOnDocuments(New List(Of String) From {"S-1"})
        Assert.Null(_service.GetDocumentEntity(document).ReleasedBy)
    End Sub

    <Fact>
    Public Sub ScreenSetup_FormOptionsAndReturnDocumentsForm()
        _service.SaveDocumentFormDisplayOptions(New DocumentFormInitializationInfo With {.ImagePaneWidth = 350, .IndexPaneWidth = 200, .ThumbnailViewOpened = True}, 1)
        Dim form = _service.GetDocumentFormInitializationInfo(1)
        Assert.Equal({350, 200}, {form.ImagePaneWidth.Value, form.IndexPaneWidth.Value})
        Assert.True(form.ThumbnailViewOpened)
        _Sql($"INSERT INTO departments (department_id, name) VALUES (901, 'Recording'), (902, 'Vitals')")
        _Sql($"INSERT INTO user_departments (user_id, department_id) VALUES (1, 901)")
        _Sql($"INSERT INTO instrument_groups (name) VALUES ('Deeds')")
        _SetOption("ea_service_type", "Orion")
        _SetOption("orion_service_url", "http://localhost/orion")
        _SetOption("rtn_doc_state", "cboDepartments=Vitals|txtFind=1", 1)
        Dim info = _service.GetReturnDocumentFormInitializationInfo(1)
        Assert.Equal(AssessorServiceTypes.Orion, info.AssessorServiceType)
        Assert.Equal({"", "Recording"}, info.Departments.Select(Function(d) d.Display))
        Assert.Equal("cboDepartments=|txtFind=1", info.ControlState)
        Assert.Equal("Deeds", info.InstrumentGroups.Single().Display)
    End Sub

    <Fact>
    Public Sub Resync_CountsOrResetsAndLogs()
        Dim document = _Add("Y-1", 91, #1990-4-4#)
        Dim criteria As New DocumentResyncCriteria With {.RecordDateStart = #1990-4-1#, .RecordDateEnd = #1990-4-30#, .CountOnly = True, .Reason = "resend"}
        Assert.Equal(1, _service.FlagItemsForResyncing(criteria).Count)
        Assert.Null(_service.GetDocumentEntity(document).LastModifiedDate)
        criteria.CountOnly = False
        _service.FlagItemsForResyncing(criteria)
        Assert.NotNull(_service.GetDocumentEntity(document).LastModifiedDate)
        Using context = _db.CreateContext()
            Assert.Equal("resend", context.EventLogs.Single(Function(e) e.ItemId = document AndAlso e.ItemType = EventItemTypes.Document).Details)
        End Using
    End Sub

    <Fact>
    Public Sub Truncate_EmptiesDocumentsAndChildren()
        Dim document = _Add("T-1", 99, #2025-1-1#)
        _Sql($"INSERT INTO images (document_id, page_number) VALUES ({document}, 1)")
        Assert.StartsWith("Removed ", _service.TruncateDocumentDataWithChildren())
        Assert.False(_service.DoesDocumentExist(document))
        Assert.Equal(0, _service.GetTotalImageCountForDocuments(New List(Of Integer) From {document}, True))
    End Sub
End Class
