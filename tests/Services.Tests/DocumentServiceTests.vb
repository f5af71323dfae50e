Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.InitializationInfo
Imports Microsoft.EntityFrameworkCore
Imports Xunit

''' <summary>
''' xUnit builds one DatabaseFixture for this class and hands it to a fresh instance for every test,
''' so rows written by one test remain in the database the others read.
''' </summary>
Public Class DocumentServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As DocumentService

    Public Sub New(db As DatabaseFixture)
        _db = db
        ' Each test instance gets its own DocumentService on the fixture's connection string.
        _service = New DocumentService(db.ConnectionString)
    End Sub

    ' Each test keeps to departments and years of its own: the tests share the database.
    Private Function _Add(number As String, departmentId As Integer, recordDate As Date, Optional sourceId As Integer? = Nothing) As Integer
        Dim document As New DocumentEntity With {.DocumentNumber = number, .DepartmentId = departmentId, .RecordDate = recordDate, .SourceId = sourceId}
        _service.AddDocumentEntity(document, 0)
        ' The id is read after the add, so this relies on AddDocumentEntity writing the generated
        ' key back into the same entity object.
        Return document.DocumentId
    End Function

    ''' <summary>
    ''' Taking a FormattableString lets ExecuteSql send the interpolated values as parameters; each
    ''' call opens and disposes its own context.
    ''' </summary>
    Private Sub _Sql(sql As FormattableString)
        Using context = _db.CreateContext()
            context.Database.ExecuteSql(sql)
        End Using
    End Sub

    Private Sub _SetOption(key As String, value As String, Optional userId As Integer? = Nothing)
        ' The Call keyword is needed in VB to invoke a member directly on a New expression; with
        ' userId left Nothing the option is stored without a user.
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = key, .OptionValue = value, .UserId = userId})
    End Sub

    <Fact>
    Public Sub RecordAndKeep_ADocument()
        ' Instrument 101 is written directly so the primary-instrument lookup below has a name to
        ' load.
        _Sql($"INSERT INTO instruments (instrument_id, name) VALUES (101, 'Deed')")
        Dim document As New DocumentEntity With {.DocumentNumber = "K-1", .DepartmentId = 11}
        document.DocumentInstruments.Add(New DocumentInstrumentEntity With {.InstrumentId = 102, .SortOrder = 1})
        _service.AddDocumentEntity(document, 101)
        Dim id As Integer = document.DocumentId
        ' Instrument 102 was attached first with SortOrder 1, and 101 comes second but flagged
        ' IsPrimary.
        _service.AddDocumentInstrumentEntity(New DocumentInstrumentEntity With {.DocumentId = id, .InstrumentId = 101, .IsPrimary = True, .SortOrder = 2})
        ' "Deed" comes back, so the primary lookup follows IsPrimary rather than the lowest
        ' SortOrder, and passing True loads the Instrument navigation.
        Assert.Equal("Deed", _service.GetPrimaryDocumentInstrumentEntity(id, True).Instrument.Name)
        _service.UpdateFileNumber(id, "F7")
        Assert.Equal("F7", _service.GetDocument("K-1", 11).FileNumber)
        _service.RemoveDocument(id)
        Assert.Null(_service.GetDocumentEntity(id))
    End Sub

    <Fact>
    Public Sub FindDocuments_ByNumberBookPageAndPrevious()
        Dim first = _Add("2021-1", 21, #2021-2-1 09:30#)
        _Add("2021-2", 21, #2021-2-2#)
        ' _Add sets no book or page, so they are filled in by SQL on the first document only.
        _Sql($"UPDATE documents SET book = '7', page = '12' WHERE document_id = {first}")
        ' Number, book and page must all match: page 13 differs, so the second check is False.
        Assert.Equal({True, False}, {_service.DoesDocumentExist("2021-1", "7", "12", Nothing), _service.DoesDocumentExist("2021-1", "7", "13", Nothing)})
        ' Within department 21, the document before "2021-2" is "2021-1".
        Assert.Equal(first, _service.GetPreviousDocumentIdByDocumentNumber(New PreviousDocumentCriteria With {.CurrentDocumentNumber = "2021-2", .DepartmentId = 21}))
        _SetOption("use_long_time_format", "1")
        Dim grid = _service.GetDocumentsForDocumentGrids(New DocumentSearchCriteria(Of DocumentsGridDocumentQueryableItem) With {.DocumentNumber = "2021-1"})
        ' With use_long_time_format set to 1, the 09:30 record date is shown with seconds and
        ' AM/PM, and the date as month/day/year.
        Assert.Equal("02/01/2021 09:30:00 AM", grid.Single().RecordDate)
    End Sub

    <Fact>
    Public Sub RecordingFigures_CountAndVolumeBySource()
        ' Sources get fixed ids so the documents below can point at them.
        _Sql($"INSERT INTO sources (source_id, name) VALUES (301, 'Counter'), (302, 'Mail')")
        _Add("F-1", 31, #1901-5-1#, 301)
        _Add("F-2", 31, #1902-5-1#, 301)
        _Add("F-3", 31, #1902-12-31 18:00#, 302)
        Dim departments As New List(Of Integer) From {31}
        ' Only F-2 and F-3 fall in 1902; F-3 is at 18:00 on the end date and still counts, so the
        ' whole of the EndDate day is included.
        Assert.Equal(2, _service.GetDocumentsRecordedCount(New DocumentsRecordedCriteria With {.StartDate = #1902-1-1#, .EndDate = #1902-12-31#, .DepartmentIds = departments}))
        Dim volume = _service.GetRecordingVolumeBySourceChartData(New RecordingVolumeBySourceCriteria With {.DepartmentIds = departments})
        ' The chart takes no dates: Counter has F-1 and F-2, Mail has F-3, and the assertion fixes
        ' the order Counter then Mail.
        Assert.Equal({"Counter 2", "Mail 1"}, volume.Select(Function(p) $"{p.SourceName} {p.DocumentCount}"))
    End Sub

    <Fact>
    Public Sub Export_DocumentsNdrinAndExtract()
        Dim withImage = _Add("E-1", 41, #2022-1-5#)
        Dim privateOnly = _Add("E-2", 41, #2022-1-6#)
        ' E-1 has a public page; E-2's only page is private.
        _Sql($"INSERT INTO images (document_id, page_number, is_private) VALUES ({withImage}, 1, false), ({privateOnly}, 1, true)")
        _Sql($"INSERT INTO parties (document_id, party_type, last_name, first_name) VALUES ({withImage}, {CInt(PartyTypes.Grantor)}, 'SMITH', 'JOHN')")
        ' Only E-1 is exported from department 41, so a document whose images are all private is
        ' left out.
        Assert.Equal("E-1", _service.GetDocumentsForNDRINExport(New DocumentExportCriteria With {.DepartmentId = 41}).Single().DocumentNumber)
        ' The extract joins the grantor's names as "LAST, FIRST".
        Assert.Equal("SMITH, JOHN", _service.GetDocumentForExtract(withImage).Grantors.Single())
    End Sub

    <Fact>
    Public Sub RelatedDocuments_AddCheckRemoveAndSvqSource()
        ' Only the parent gets source 7; the SVQ document starts with none.
        Dim parent = _Add("R-1", 51, #2023-1-1#, 7)
        Dim svq = _Add("R-1-SVQ", 51, #2023-1-1#)
        _service.AddRelatedDocumentEntity(New RelatedDocumentEntity With {.DocumentId = parent, .RelatedId = svq, .RelatedDocumentNumber = "R-1-SVQ"})
        Assert.True(_service.RelatedExists(parent, svq))
        ' The link is removed by the related document's number, not by its id.
        _service.RemoveRelatedDocumentRecord(parent, "R-1-SVQ")
        Assert.False(_service.RelatedExists(parent, svq))
        ' This runs after the link row is gone, so copying the parent's source does not depend on
        ' the related-document row.
        _service.UpdateSVQSourceFromParentDocument(parent, "R-1-SVQ")
        Assert.Equal(7, _service.GetDocumentEntity(svq).SourceId)
    End Sub

    <Fact>
    Public Sub BookTypes_SaveValidateListDeleteAndLabels()
        ' Checked before book_label is set by this test.
        Assert.Equal("Page", _service.GetPageLabel())
        _SetOption("book_label", "Liber")
        ' An empty BookType is refused, and the message uses the book_label option "Liber".
        Assert.Equal("A Liber type name is required.", _service.SaveBookType(New BookType, True).Single().Message)
        Dim official As New BookType With {.Name = "Official"}
        ' An empty list means the save passed; it also fills BookTypeId, which the delete below
        ' uses.
        Assert.Empty(_service.SaveBookType(official, True))
        Assert.Equal("Official", _service.GetBookTypesList().Single().Name)
        _service.DeleteBookType(official.BookTypeId)
        Assert.Empty(_service.GetBookTypesList())
    End Sub

    <Fact>
    Public Sub AutoRoll_NextBookWhenPagesOverrun()
        ' Every call shares the same page figures and changes only the book, the overage flag and
        ' the increment type.
        Dim roll = Function(book As String, allowOverage As Boolean, type As IncrementTypes) _service.GetBookTypeAutoRollInfo(book, "", 498, True, allowOverage, 500, 6, type).BookNumber
        ' Numeric keeps the prefix and width (B009 to B010), alphabetic carries Z to AA, and with
        ' overage allowed "12" stays on the same book.
        Assert.Equal({"B010", "AA", "12"}, {roll("B009", False, IncrementTypes.Numeric), roll("Z", False, IncrementTypes.Alphabetic), roll("12", True, IncrementTypes.Numeric)})
    End Sub

    <Fact>
    Public Sub SourcesAndReturnMethods_UpdateListValidate()
        Dim mail As New List(Of DocumentReturnMethod) From {New DocumentReturnMethod With {.Name = "Mail"}}
        _service.UpdateSourcesAndReturnMethods(New List(Of DocumentSource) From {New DocumentSource With {.Name = "Fax"}}, mail)
        ' The second call stores the sources again, and Fax is gone afterwards, so each call
        ' replaces the whole source list.
        _service.UpdateSourcesAndReturnMethods(New List(Of DocumentSource) From {New DocumentSource With {.Name = "Walk-in"}}, mail)
        Assert.Equal("Walk-in", _service.GetSources().Single().Name)
        ' IncludeAdditionalItemFirst puts an entry with an empty Display ahead of "Mail".
        Assert.Equal({"", "Mail"}, _service.GetReturnMethodsForSelection(New ReturnMethodCriteria With {.IncludeAdditionalItemFirst = True}).Select(Function(i) i.Display))
        ' A new source with the same name as the stored "Walk-in" gets at least one validation
        ' result.
        Assert.NotEmpty(_service.ValidateDocumentSource(New DocumentSource With {.Name = "Walk-in"}))
    End Sub

    <Fact>
    Public Sub DocumentImages_PathsAndPrivacy()
        _SetOption("resource_path", "/data")
        Dim open = _Add("I-1", 61, #2024-1-1#)
        Dim closed = _Add("I-2", 61, #2024-1-1#)
        _Sql($"INSERT INTO images (document_id, page_number, relative_path, file_name, is_private) VALUES ({open}, 1, '24', 'a.tif', false), ({closed}, 1, '24', 'c.tif', true)")
        Dim both As New List(Of Integer) From {open, closed}
        ' Only the public page of I-1 is returned, and its FullPath is resource_path, then
        ' relative_path, then file_name.
        Assert.Equal(IO.Path.Combine("/data", "24", "a.tif"), _service.GetDocumentImagesForDocuments(New GetDocumentImagesCriteria With {.DocumentIds = both}).Single().FullPath)
        ' False because I-1 has a public image, even though I-2 has only a private one.
        Assert.False(_service.DoDocumentsContainOnlyPrivateImages(both))
    End Sub

    <Fact>
    Public Sub AssessorNumbers_ByDocumentAndId()
        Dim document = _Add("A-1", 71, #2024-2-1#)
        _Sql($"INSERT INTO assessor_numbers (document_id, number) VALUES ({document}, '12-34')")
        Dim number = _service.GetAssessorNumbersByDocumentId(New AssessorNumberCriteria With {.DocumentId = document}).Single()
        ' Looking up by number and document gives the same id as the record listed for that
        ' document.
        Assert.Equal(number.AssessorNumberId, _service.GetAssessorNumberID("12-34", document))
    End Sub

    <Fact>
    Public Sub WhereADocumentStands_ReceiptAndReleases()
        Dim document = _Add("S-1", 81, #2024-3-1#)
        _Sql($"UPDATE documents SET released_by = 'clerk' WHERE document_id = {document}")
        _Sql($"INSERT INTO receipts (receipt_id, receipt_number) VALUES (801, 'R-801')")
        _Sql($"INSERT INTO receipt_items (receipt_id, document_id) VALUES (801, {document})")
        ' Returns the receipt number of the receipt that lists the document.
        Assert.Equal("R-801", _service.IsDocumentAssociatedWithReceipt(document))
        ' Documents are picked by number, so "S-1" is enough to clear released_by.
        _service.ClearReleasedByOnDocuments(New List(Of String) From {"S-1"})
        Assert.Null(_service.GetDocumentEntity(document).ReleasedBy)
    End Sub

    <Fact>
    Public Sub ScreenSetup_FormOptionsAndReturnDocumentsForm()
        _service.SaveDocumentFormDisplayOptions(New DocumentFormInitializationInfo With {.ImagePaneWidth = 350, .ThumbnailViewOpened = True}, 1)
        Assert.Equal(350, _service.GetDocumentFormInitializationInfo(1).ImagePaneWidth)
        _Sql($"INSERT INTO departments (department_id, name) VALUES (901, 'Recording')")
        _Sql($"INSERT INTO user_departments (user_id, department_id) VALUES (1, 901)")
        ' The saved state names "Vitals", which is not one of user 1's departments.
        _SetOption("rtn_doc_state", "cboDepartments=Vitals|txtFind=1", 1)
        Dim info = _service.GetReturnDocumentFormInitializationInfo(1)
        ' The department list starts with an empty entry, followed by user 1's own departments.
        Assert.Equal({"", "Recording"}, info.Departments.Select(Function(d) d.Display))
        ' The unknown department value is blanked, while txtFind keeps its value.
        Assert.Equal("cboDepartments=|txtFind=1", info.ControlState)
    End Sub

    <Fact>
    Public Sub Resync_CountsOrResetsAndLogs()
        Dim document = _Add("Y-1", 91, #1990-4-4#)
        Dim criteria As New DocumentResyncCriteria With {.RecordDateStart = #1990-4-1#, .RecordDateEnd = #1990-4-30#, .CountOnly = True, .Reason = "resend"}
        ' CountOnly only counts: the one document dated in April 1990 is found, and its
        ' LastModifiedDate stays null.
        Assert.Equal(1, _service.FlagItemsForResyncing(criteria).Count)
        Assert.Null(_service.GetDocumentEntity(document).LastModifiedDate)
        criteria.CountOnly = False
        ' The same criteria run for real this time; the Reason text ends up as the Details of a
        ' document event log.
        _service.FlagItemsForResyncing(criteria)
        Using context = _db.CreateContext()
            Assert.Equal("resend", context.EventLogs.Single(Function(e) e.ItemId = document AndAlso e.ItemType = EventItemTypes.Document).Details)
        End Using
    End Sub

    <Fact>
    Public Sub Truncate_EmptiesDocumentsAndChildren()
        Dim document = _Add("T-1", 99, #2025-1-1#)
        ' The returned report starts with "Removed "; the whole documents table is emptied, not
        ' only this test's rows.
        Assert.StartsWith("Removed ", _service.TruncateDocumentDataWithChildren())
        Assert.False(_service.DoesDocumentExist(document))
    End Sub
End Class
