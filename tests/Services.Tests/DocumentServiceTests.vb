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
        Dim document As New DocumentEntity With {.DocumentNumber = "K-1", .DepartmentId = 11, .Notes = "note"}
        document.DocumentInstruments.Add(New DocumentInstrumentEntity With {.InstrumentId = 102, .SortOrder = 2})
        _service.AddDocumentEntity(document, 101)
        Dim id As Integer = document.DocumentId
        _service.AddDocumentInstrumentEntity(New DocumentInstrumentEntity With {.DocumentId = id, .InstrumentId = 101, .IsPrimary = True})
        Assert.Equal(2, _service.GetDocumentEntityByNumber("K-1", 11, True).DocumentInstruments.Count)
        Assert.Equal("Deed", _service.GetPrimaryDocumentInstrumentEntity(id, True).Instrument.Name)
        Assert.Equal({"11", "note"}, {_service.GetDepartmentID(id).ToString(), _service.GetDocumentNotes(id)})
        _service.UpdateFileNumber(id, "F7")
        Assert.Equal("F7", _service.GetDocument("K-1", 11).FileNumber)
        _service.RemoveDocument(id)
        Assert.Null(_service.GetDocumentEntity(id))
        Assert.Null(_service.GetPrimaryDocumentInstrumentEntity(id, False))
    End Sub

    <Fact>
    Public Sub FindDocuments_ByNumberDateDepartmentAndPackage()
        Dim first = _Add("2021-1", 21, #2021-2-1 09:30#)
        Dim second = _Add("2021-2", 21, #2021-2-2#)
        _Sql($"UPDATE documents SET book = '7', page = '12', e_package_number = 'P9', e_package_sequence = 2, e_vendor_id = 4 WHERE document_id = {first}")
        Assert.True(_service.DoesDocumentExist("2021-1", "7", "12", Nothing))
        Assert.False(_service.DoesDocumentExist("2021-1", "7", "13", Nothing))
        Assert.False(_service.IsDocumentNumberInUseForDepartment("2021-1", 22))
        Assert.Throws(Of ArgumentException)(Function() _service.IsDocumentNumberInUseForDepartment("2021-1", 0))
        Assert.Equal(first, _service.GetPreviousDocumentIdByDocumentNumber(New PreviousDocumentCriteria With {.CurrentDocumentNumber = "2021-2", .DepartmentId = 21}))
        Assert.Equal({first, second}, _service.GetDocumentIds(New GetDocumentIdsCriteria With {.DepartmentId = 21}))
        _SetOption("use_long_time_format", "1")
        Dim grid = _service.GetDocumentsForDocumentGrids(New DocumentSearchCriteria(Of DocumentsGridDocumentQueryableItem) With {.DocumentNumber = "2021-1"})
        Assert.Equal("02/01/2021 09:30:00 AM", grid.Single().RecordDate)
        Assert.Equal(CLng(first), _service.GetDocumentIDForEPackageAndSequence("P9", 2, 4))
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
        Assert.Contains(_service.GetRecordingYearsForSelection(), Function(y) y.Value = 1902)
        Dim volume = _service.GetRecordingVolumeBySourceChartData(New RecordingVolumeBySourceCriteria With {.DepartmentIds = departments})
        Assert.Equal({"Counter 2", "Mail 1"}, volume.Select(Function(p) $"{p.SourceName} {p.DocumentCount}"))
    End Sub

    <Fact>
    Public Sub Export_DocumentsNdrinAndExtract()
        Dim withImage = _Add("E-1", 41, #2022-1-5#)
        Dim privateOnly = _Add("E-2", 41, #2022-1-6#)
        _Sql($"INSERT INTO images (document_id, page_number, is_private) VALUES ({withImage}, 1, false), ({privateOnly}, 1, true)")
        _Sql($"INSERT INTO parties (document_id, party_type, last_name, first_name) VALUES ({withImage}, {CInt(PartyTypes.Grantor)}, 'SMITH', 'JOHN')")
        Dim criteria As New DocumentExportCriteria With {.DepartmentId = 41}
        Assert.Equal(2, _service.GetDocumentsForExport(criteria).Count)
        Assert.Equal("E-1", _service.GetDocumentsForNDRINExport(criteria).Single().DocumentNumber)
        Assert.Equal("SMITH, JOHN", _service.GetDocumentForExtract(withImage).Grantors.Single())
    End Sub

    <Fact>
    Public Sub RelatedDocuments_AddCheckRemoveAndSvqSource()
        Dim parent = _Add("R-1", 51, #2023-1-1#, 7)
        Dim svq = _Add("R-1-SVQ", 51, #2023-1-1#)
        _service.AddRelatedDocumentEntity(New RelatedDocumentEntity With {.DocumentId = parent, .RelatedId = svq, .RelatedDocumentNumber = "R-1-SVQ"})
        Assert.True(_service.RelatedExists(parent, svq))
        _service.RemoveRelatedDocumentRecord(parent, "R-1-SVQ")
        Assert.False(_service.RelatedExists(parent, svq))
        _service.UpdateSVQSourceFromParentDocument(parent, "R-1-SVQ")
        Assert.Equal(7, _service.GetDocumentEntity(svq).SourceId)
    End Sub

    <Fact>
    Public Sub BookTypes_SaveValidateListDeleteAndLabels()
        Assert.Equal({"Book", "Page", "Vol/Cert"}, {_service.GetBookLabel(), _service.GetPageLabel(), _service.GetVolCertLabel()})
        _SetOption("book_label", "Liber")
        Assert.Equal("A Liber type name is required.", _service.SaveBookType(New BookType With {.AutoBook = True}, True)(0).Message)
        Dim official As New BookType With {.Name = "Official", .AutoBook = True, .CurrentBook = "12", .NextAvailablePage = 1, .MaxPages = 500}
        Assert.Empty(_service.SaveBookType(official, True))
        Assert.NotEmpty(_service.SaveBookType(New BookType With {.Name = "Official"}, True))
        Assert.Equal("12", _service.GetBookType(official.BookTypeId).CurrentBook)
        Assert.Equal("Official", _service.GetBookTypesList().Single().Name)
        Assert.Equal({"", "Official"}, _service.GetBookTypeComboBoxItems(New BookTypeCriteria With {.IncludeAdditionalItemFirst = True}).Select(Function(i) i.Display))
        Assert.True(_service.HasAnyAutoBook())
        _service.DeleteBookType(official.BookTypeId)
        Assert.False(_service.HasAnyAutoBook())
    End Sub

    <Fact>
    Public Sub AutoRoll_NextBookWhenPagesOverrun()
        Assert.Equal("12 495", _RollText(_service.GetBookTypeAutoRollInfo("12", "", 495, True, False, 500, 6, IncrementTypes.Numeric)))
        Assert.Equal("B010 1", _RollText(_service.GetBookTypeAutoRollInfo("B009", "", 498, True, False, 500, 6, IncrementTypes.Numeric)))
        Assert.Equal("AA 1", _RollText(_service.GetBookTypeAutoRollInfo("Z", "", 498, True, False, 500, 6, IncrementTypes.Alphabetic)))
        Assert.Equal("12 498", _RollText(_service.GetBookTypeAutoRollInfo("12", "", 498, True, True, 500, 6, IncrementTypes.Numeric)))
    End Sub

    Private Shared Function _RollText(info As AutoRollInfo) As String
        Return $"{info.BookNumber} {info.PageNumber}"
    End Function

    <Fact>
    Public Sub SourcesAndReturnMethods_UpdateListValidate()
        _service.UpdateSourcesAndReturnMethods(New List(Of DocumentSource) From {New DocumentSource With {.Name = "Walk-in"}, New DocumentSource With {.Name = "Fax"}},
                                               New List(Of DocumentReturnMethod) From {New DocumentReturnMethod With {.Name = "Mail"}})
        Dim walkIn = _service.GetSources().Single(Function(s) s.Name = "Walk-in")
        Dim mail = _service.GetReturnMethods().Single()
        Assert.Equal({"Walk-in", "Mail"}, {_service.GetSourceName(walkIn.SourceId), _service.GetReturnMethodName(mail.ReturnMethodId)})
        _service.UpdateSourcesAndReturnMethods(New List(Of DocumentSource) From {walkIn}, New List(Of DocumentReturnMethod) From {mail})
        Assert.Single(_service.GetSources())
        Assert.Equal({"", "Mail"}, _service.GetReturnMethodsForSelection(New ReturnMethodCriteria With {.IncludeAdditionalItemFirst = True}).Select(Function(i) i.Display))
        Assert.NotEmpty(_service.ValidateDocumentSource(New DocumentSource With {.Name = "Walk-in"}))
        Assert.NotEmpty(_service.ValidateReturnMethod(New DocumentReturnMethod With {.Name = " "}))
    End Sub

    <Fact>
    Public Sub DocumentImages_CountsPathsAndPrivacy()
        _SetOption("resource_path", "/data")
        Dim open = _Add("I-1", 61, #2024-1-1#)
        Dim closed = _Add("I-2", 61, #2024-1-1#)
        _Sql($"INSERT INTO images (document_id, page_number, relative_path, file_name, is_private) VALUES ({open}, 1, '24', 'a.tif', false), ({closed}, 1, '24', 'c.tif', true)")
        Dim both As New List(Of Integer) From {open, closed}
        Assert.Equal(IO.Path.Combine("/data", "24", "a.tif"), _service.GetDocumentImagesForDocuments(New GetDocumentImagesCriteria With {.DocumentIds = both}).Single().FullPath)
        Assert.Equal(2, _service.GetTotalImageCountForDocuments(both, True))
        Assert.True(_service.DoDocumentsContainOnlyPrivateImages(New List(Of Integer) From {closed}))
        Assert.False(_service.DoDocumentsContainOnlyPrivateImages(both))
        Assert.True(_service.DoDocumentsContainAnyPrivateImages(both))
    End Sub

    <Fact>
    Public Sub AssessorNumbers_ByDocumentAndId()
        Dim document = _Add("A-1", 71, #2024-2-1#)
        _Sql($"INSERT INTO assessor_numbers (document_id, number) VALUES ({document}, '12-34')")
        Dim number = _service.GetAssessorNumbersByDocumentId(New AssessorNumberCriteria With {.DocumentId = document}).Single()
        Assert.Equal(number.AssessorNumberId, _service.GetAssessorNumberID("12-34", document))
        Assert.Equal(0, _service.GetAssessorNumberID("99", document))
    End Sub

    <Fact>
    Public Sub WhereADocumentStands_ReceiptQueuesIDocAndReleases()
        Dim document = _Add("S-1", 81, #2024-3-1#)
        _Sql($"UPDATE documents SET flagged_for_i_doc = true, pt55sequence_number = 'PT-9', released_by = 'clerk' WHERE document_id = {document}")
        _Sql($"INSERT INTO receipts (receipt_id, receipt_number) VALUES (801, 'R-801')")
        _Sql($"INSERT INTO receipt_items (receipt_id, document_id) VALUES (801, {document})")
        _Sql($"INSERT INTO print_queues (print_queue_id, is_public) VALUES (801, true)")
        _Sql($"INSERT INTO print_queue_items (print_queue_id, document_id) VALUES (801, {document})")
        Assert.Equal("R-801", _service.IsDocumentAssociatedWithReceipt(document))
        Assert.True(_service.IsDocumentFlaggedForIDoc(document))
        Assert.True(_service.IsDocumentInPublicPrintQueue(document))
        Assert.Equal({True, False}, {_service.IsAnyReceiptDocumentInPublicPrintQueue(801), _service.IsAnyReceiptDocumentInPublicPrintQueue(802)})
        Assert.Equal({True, False}, {_service.IsPT55SequenceNumberUsed("PT-9", 0), _service.IsPT55SequenceNumberUsed("PT-9", document)})
        _service.ClearReleasedByOnDocuments(New List(Of String) From {"S-1"})
        Assert.Null(_service.GetDocumentEntity(document).ReleasedBy)
    End Sub

    <Fact>
    Public Sub ScreenSetup_FormOptionsAndReturnDocumentsForm()
        _service.SaveDocumentFormDisplayOptions(New DocumentFormInitializationInfo With {.ImagePaneWidth = 350, .ThumbnailViewOpened = True}, 1)
        Assert.Equal(350, _service.GetDocumentFormInitializationInfo(1).ImagePaneWidth)
        _Sql($"INSERT INTO departments (department_id, name) VALUES (901, 'Recording'), (902, 'Vitals')")
        _Sql($"INSERT INTO user_departments (user_id, department_id) VALUES (1, 901)")
        _Sql($"INSERT INTO instrument_groups (name) VALUES ('Deeds')")
        _SetOption("ea_service_type", "Orion")
        _SetOption("orion_service_url", "http://localhost/orion")
        _SetOption("rtn_doc_state", "cboDepartments=Vitals|txtFind=1", 1)
        Dim info = _service.GetReturnDocumentFormInitializationInfo(1)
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
        Assert.StartsWith("Removed ", _service.TruncateDocumentDataWithChildren())
        Assert.False(_service.DoesDocumentExist(document))
    End Sub
End Class
