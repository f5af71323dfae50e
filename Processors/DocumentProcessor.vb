Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.POCO.Results
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>Documents and what hangs on them, with the searches, figures and exports over them.</summary>
Partial Public Class DocumentProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Record And Keep "
    Public Sub AddDocumentEntity(newDocument As DocumentEntity)
        Using context = CreateContext()
            context.Documents.Add(newDocument)
            ' The first save stores the document, so newDocument.DocumentId then holds its id.
            ' Each instrument can be stamped with that id only after this, and the second save
            ' writes them.
            context.SaveChanges()
            ' DocumentInstruments must not be Nothing, since For Each over Nothing throws.
            For Each docInstrument In newDocument.DocumentInstruments
                docInstrument.DocumentId = newDocument.DocumentId
                context.DocumentInstruments.Add(docInstrument)
            Next
            context.SaveChanges()
        End Using
    End Sub

    Public Sub AddDocumentInstrumentEntity(newDocumentInstrument As DocumentInstrumentEntity)
        Using context = CreateContext()
            ' Saves one instrument row as given; the caller has to set its DocumentId.
            context.DocumentInstruments.Add(newDocumentInstrument)
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetDocumentEntity(documentId As Integer) As DocumentEntity
        Using context = CreateContext()
            ' Returns Nothing when no document has the id. Several getters below read one field
            ' from this full row, each opening its own context.
            Return context.Documents.FirstOrDefault(Function(d) d.DocumentId = documentId)
        End Using
    End Function

    Public Function GetDocument(docNumber As String, departmentId As Integer) As DocumentEntity
        ' Always filtered by department, and never loads instruments.
        Return GetDocumentEntityByNumber(docNumber, departmentId, False)
    End Function

    Public Function GetDocumentEntityByNumber(documentNumber As String, departmentFilter As Integer?, includeDocInstruments As Boolean) As DocumentEntity
        Using context = CreateContext()
            ' When a number repeats, the lowest DocumentId wins. A number used by ids 42 and 50 in
            ' different departments gives 42 when departmentFilter is Nothing.
            Dim document = _ByNumber(context, documentNumber, departmentFilter).OrderBy(Function(d) d.DocumentId).FirstOrDefault()
            ' Instruments are loaded only on request, and then in SortOrder. Otherwise
            ' DocumentInstruments is left as the query returned it.
            If document IsNot Nothing AndAlso includeDocInstruments Then
                document.DocumentInstruments = context.DocumentInstruments.Where(Function(i) i.DocumentId = document.DocumentId).
                    OrderBy(Function(i) i.SortOrder).ToList()
            End If
            Return document
        End Using
    End Function

    Public Function GetPrimaryDocumentInstrumentEntity(documentID As Integer, includeInstrumentEntity As Boolean) As DocumentInstrumentEntity
        Using context = CreateContext()
            ' Sorting descending on IsPrimary puts True first. With no instrument marked primary,
            ' the lowest SortOrder wins. Nothing comes back when the document has no instruments.
            Dim docInstrument = context.DocumentInstruments.Where(Function(i) i.DocumentId = documentID).
                OrderByDescending(Function(i) i.IsPrimary).ThenBy(Function(i) i.SortOrder).FirstOrDefault()
            If docInstrument IsNot Nothing AndAlso includeInstrumentEntity Then
                ' The instrument row is fetched by a second query, and only when asked for.
                docInstrument.Instrument = context.Instruments.FirstOrDefault(Function(i) i.InstrumentId = docInstrument.InstrumentId)
            End If
            Return docInstrument
        End Using
    End Function

    Public Function GetDepartmentID(documentId As Integer) As Integer
        ' Returns 0 when the document doesn't exist.
        Return If(GetDocumentEntity(documentId)?.DepartmentId, 0)
    End Function

    Public Function GetDocumentClasses(documentId As Integer) As List(Of DocumentClass)
        Using context = CreateContext()
            Return context.DocumentClasses.Where(Function(c) c.DocumentId = documentId).OrderBy(Function(c) c.Name).ToList()
        End Using
    End Function

    Public Function GetDocumentNotes(documentID As Integer) As String
        ' Returns an empty string both when the document is missing and when Notes is Nothing.
        ' GetUCCDescription below does the same.
        Return If(GetDocumentEntity(documentID)?.Notes, String.Empty)
    End Function

    Public Function GetUCCDescription(documentId As Integer) As String
        Return If(GetDocumentEntity(documentId)?.UccDescription, String.Empty)
    End Function

    Public Sub UpdateFileNumber(documentId As Integer, fileNumber As String)
        ' Does nothing when no document has the id, because _UpdateDocument returns without error.
        _UpdateDocument(documentId, Sub(d) d.FileNumber = fileNumber)
    End Sub

    Public Sub UpdateDocumentReturnToSelectionName(documentId As Long, returnToSelectionName As String)
        ' CInt throws OverflowException for an id above 2,147,483,647.
        _UpdateDocument(CInt(documentId), Sub(d) d.ReturnToSelectionName = returnToSelectionName)
    End Sub

    Public Sub UpdateLastModifiedDateToNow(documentId As Integer)
        _UpdateDocument(documentId, Sub(d) d.LastModifiedDate = Now)
    End Sub

    Public Sub RemoveDocument(documentId As Integer)
        Using context = CreateContext()
            ' Child tables come first and documents last. The doubled braces leave a literal {0}
            ' in the text. For images the statement reads DELETE FROM images WHERE document_id =
            ' {0}, and ExecuteSqlRaw binds documentId to it.
            For Each table In {"document_instruments", "images", "assessor_numbers", "document_classes", "parties", "legals", "documents"}
                ' The table names are this list's own; only the id goes in as a parameter.
                context.Database.ExecuteSqlRaw($"DELETE FROM {table} WHERE document_id = {{0}}", documentId)
            Next
            ' Links are removed whichever side the document is on.
            context.RelatedDocuments.Where(Function(r) r.DocumentId = documentId OrElse r.RelatedId = documentId).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Find "
    Public Function DoesDocumentExist(documentId As Integer) As Boolean
        ' Loads the full row just to test whether it exists.
        Return GetDocumentEntity(documentId) IsNot Nothing
    End Function

    Public Function DoesDocumentExist(docNumber As String, book As String, page As String, volCert As String) As Boolean
        ' Blank arguments act as wildcards. If all four are blank the result is False, rather than
        ' matching every document.
        If {docNumber, book, page, volCert}.All(Function(v) String.IsNullOrWhiteSpace(v)) Then Return False
        Using context = CreateContext()
            ' For example, number 123 and page 45 with book and volCert blank is true for any
            ' document that has both that number and that page.
            Return context.Documents.Any(Function(d) (String.IsNullOrWhiteSpace(docNumber) OrElse d.DocumentNumber = docNumber) AndAlso
                (String.IsNullOrWhiteSpace(book) OrElse d.Book = book) AndAlso (String.IsNullOrWhiteSpace(page) OrElse d.Page = page) AndAlso
                (String.IsNullOrWhiteSpace(volCert) OrElse d.VolCert = volCert))
        End Using
    End Function

    Public Function DoesDocumentExist(docNumber As String, departmentId As Integer) As Boolean
        ' Same as IsDocumentNumberInUseForDepartment.
        Return IsDocumentNumberInUseForDepartment(docNumber, departmentId)
    End Function

    Public Function GetDocumentIdByNumber(documentNumber As String) As Long
        ' Returns 0 when not found. A number that repeats across departments gives the lowest
        ' DocumentId.
        Return If(GetDocumentEntityByNumber(documentNumber, Nothing, False)?.DocumentId, 0)
    End Function

    Public Function GetDocumentIdByNumberAndDepartment(documentNumber As String, departmentID As Integer) As Long
        ' Returns 0 when the number isn't used in that department.
        Return If(GetDocumentEntityByNumber(documentNumber, departmentID, False)?.DocumentId, 0)
    End Function

    Public Function GetDocumentNumberForDocumentID(documentID As Integer) As String
        Return If(GetDocumentEntity(documentID)?.DocumentNumber, String.Empty)
    End Function

    Public Function IsDocumentNumberInUseForDepartment(documentNumberToCheck As String, departmentId As Integer) As Boolean
        Using context = CreateContext()
            ' Any() runs as an existence test, so no row is loaded.
            Return _ByNumber(context, documentNumberToCheck, departmentId).Any()
        End Using
    End Function

    Public Function GetPreviousDocumentIdByDocumentNumber(criteria As PreviousDocumentCriteria) As Integer
        Using context = CreateContext()
            Dim current As String = criteria.CurrentDocumentNumber
            ' Document numbers compare as text, not as numbers. Before 100, among 99, 10 and 1000,
            ' only 10 is smaller: 99 starts with a higher character, and 1000 is longer with 100
            ' as its prefix.
            Dim query = context.Documents.Where(Function(d) String.Compare(d.DocumentNumber, current) < 0)
            If criteria.DepartmentId.HasValue Then query = query.Where(Function(d) d.DepartmentId = criteria.DepartmentId.Value)
            ' The largest smaller number wins; 0 comes back when none is smaller.
            Return query.OrderByDescending(Function(d) d.DocumentNumber).Select(Function(d) d.DocumentId).FirstOrDefault()
        End Using
    End Function

    Public Function GetDocumentIds(criteria As GetDocumentIdsCriteria) As List(Of Integer)
        Using context = CreateContext()
            ' Filters to a single department or, when none is given, to all departments, since
            ' _InRange treats Nothing as no filter.
            Dim departments = If(criteria.DepartmentId.HasValue, New List(Of Integer) From {criteria.DepartmentId.Value}, Nothing)
            Return _InRange(context.Documents, criteria.RecordDateStart, criteria.RecordDateEnd, departments).OrderBy(Function(d) d.DocumentId).Select(Function(d) d.DocumentId).ToList()
        End Using
    End Function

    Public Function GetDocumentIdsWithNumbers(criteria As DocumentSearchCriteria(Of MinimalDocumentSearchResult)) As List(Of DocumentIDWithNumber)
        Using context = CreateContext()
            ' Sorted by number, with only the id and number projected.
            Return _Search(context, criteria).OrderBy(Function(d) d.DocumentNumber).
                Select(Function(d) New DocumentIDWithNumber With {.DocumentId = d.DocumentId, .DocumentNumber = d.DocumentNumber}).ToList()
        End Using
    End Function

    Public Function GetDocumentsForDocumentGrids(criteria As DocumentSearchCriteria(Of DocumentsGridDocumentQueryableItem)) As List(Of DocumentsGridDocument)
        ' The format is chosen before the query. The long format adds seconds, and both formats
        ' use a 12-hour clock with AM or PM.
        Dim dateFormat As String = If(criteria.UseLongTimeFormat, "MM/dd/yyyy hh:mm:ss tt", "MM/dd/yyyy hh:mm tt")
        Using context = CreateContext()
            ' Rows are loaded first. One more query then fetches the primary instrument names for
            ' just these ids, and the grid items are built in memory.
            Dim documents = _Search(context, criteria).OrderBy(Function(d) d.DocumentNumber).ToList()
            Dim instruments = _PrimaryInstrumentNames(context, documents.Select(Function(d) d.DocumentId).ToList())
            ' Invariant culture keeps the month-day order, separators and AM/PM marker the same on
            ' every machine. A missing record date shows as empty, as does the instrument of a
            ' document that has none.
            Return documents.Select(Function(d) New DocumentsGridDocument With {
                .DocumentId = d.DocumentId, .DocumentNumber = d.DocumentNumber, .Book = d.Book, .Page = d.Page, .NumberOfPages = d.NumberOfPages,
                .RecordDate = If(d.RecordDate.HasValue, d.RecordDate.Value.ToString(dateFormat, Globalization.CultureInfo.InvariantCulture), String.Empty),
                .Instrument = instruments.GetValueOrDefault(d.DocumentId, String.Empty)}).ToList()
        End Using
    End Function

    Public Function GetDocumentsByDateDepartment(recordDateStart As Date?, recordDateEnd As Date?, departments As List(Of Integer)) As IEnumerable(Of DocumentDatesAndDepartment)
        Using context = CreateContext()
            ' Ordered by record date and projected in SQL to the id, date and department.
            Return _InRange(context.Documents, recordDateStart, recordDateEnd, departments).OrderBy(Function(d) d.RecordDate).Select(Function(d) New DocumentDatesAndDepartment With {
                .DocumentId = d.DocumentId, .RecordDate = d.RecordDate, .DepartmentId = d.DepartmentId}).ToList()
        End Using
    End Function

    Public Function GetDocumentIdNumberRecordDateForDepartment(departmentId As Integer) As List(Of DocumentIdNumberRecordDate)
        Using context = CreateContext()
            ' Every document of the department, ordered by number as text.
            Return context.Documents.Where(Function(d) d.DepartmentId = departmentId).OrderBy(Function(d) d.DocumentNumber).
                Select(Function(d) New DocumentIdNumberRecordDate With {.DocumentId = d.DocumentId, .DocumentNumber = d.DocumentNumber, .RecordDate = d.RecordDate}).ToList()
        End Using
    End Function

    Public Function GetDocumentIDForEPackageAndSequence(packageNumber As String, documentSequence As Integer, eVendorID As Integer) As Long
        Using context = CreateContext()
            ' All three values must match; returns 0 when no document matches.
            Return context.Documents.Where(Function(d) d.EPackageNumber = packageNumber AndAlso d.EPackageSequence = documentSequence AndAlso d.EVendorId = eVendorID).
                Select(Function(d) d.DocumentId).FirstOrDefault()
        End Using
    End Function

    Public Function GetPagesInDocument(docNumber As String, departmentId As Integer) As Integer
        ' Returns 0 when the document is missing. The lookup is always within the department.
        Return If(GetDocument(docNumber, departmentId)?.NumberOfPages, 0)
    End Function
#End Region
#Region " Recording Figures "
    Public Function GetDocumentsRecordedCount(criteria As DocumentsRecordedCriteria) As Integer
        Using context = CreateContext()
            ' Uses the same range rules as the searches, so an end date without a time counts that
            ' whole day.
            Return _InRange(context.Documents, criteria.StartDate, criteria.EndDate, criteria.DepartmentIds).Count()
        End Using
    End Function

    Public Function GetEarliestDocumentRecordedDate() As Date
        Using context = CreateContext()
            ' Min over a nullable date gives Nothing when no document has a record date or there
            ' are no documents, and Today stands in for it then.
            Return If(context.Documents.Min(Function(d) d.RecordDate), Today)
        End Using
    End Function

    Public Function GetRecordingYearsForSelection() As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            ' Years are extracted and made distinct in SQL, newest first. AsEnumerable moves the
            ' rest into memory, where each year becomes both the value and the display text.
            Return context.Documents.Where(Function(d) d.RecordDate IsNot Nothing).Select(Function(d) d.RecordDate.Value.Year).Distinct().
                OrderByDescending(Function(y) y).AsEnumerable().Select(Function(y) New StandardComboBoxItem(y, y.ToString())).ToList()
        End Using
    End Function

    Public Function GetRecordingVolumeBySourceChartData(criteria As RecordingVolumeBySourceCriteria) As List(Of RecordingVolumeBySourceDataPoint)
        Using context = CreateContext()
            ' Counting is grouped in SQL by SourceId, which may be Nothing.
            Dim counts = _InRange(context.Documents, criteria.StartDate, criteria.EndDate, criteria.DepartmentIds).
                GroupBy(Function(d) d.SourceId).Select(Function(g) New With {.SourceId = g.Key, .Count = g.Count()}).ToList()
            ' All source names are loaded once to label the groups.
            Dim names = context.Sources.ToDictionary(Function(s) s.SourceId, Function(s) s.Name)
            ' A group whose SourceId is Nothing is looked up as 0, and a group whose source no
            ' longer exists finds no name. Both show as (None), unless a source with id 0 exists.
            Return counts.Select(Function(c) New RecordingVolumeBySourceDataPoint With {.DocumentCount = c.Count,
                .SourceName = If(names.GetValueOrDefault(If(c.SourceId, 0)), "(None)")}).
                OrderBy(Function(p) p.SourceName).ToList()
        End Using
    End Function
#End Region
#Region " Export "
    ' An NDRIN export leaves out documents that have no public image.
    Public Function GetDocumentsForExport(criteria As DocumentExportCriteria) As List(Of DocumentExportResult)
        Using context = CreateContext()
            ' One department or all of them, as in GetDocumentIds.
            Dim query = _InRange(context.Documents, criteria.StartDate, criteria.EndDate, If(criteria.DepartmentId.HasValue, New List(Of Integer) From {criteria.DepartmentId.Value}, Nothing))
            ' Nothing means no id filter; an empty list matches nothing.
            If criteria.DocumentIds IsNot Nothing Then query = query.Where(Function(d) criteria.DocumentIds.Contains(d.DocumentId))
            Dim documents = query.OrderBy(Function(d) d.DocumentNumber).ToList()
            Dim ids = documents.Select(Function(d) d.DocumentId).ToList()
            Dim instruments = _PrimaryInstrumentNames(context, ids)
            ' Only public images are counted, grouped in SQL per document. A document with 3
            ' images, 1 of them private, gets ImageCount 2.
            Dim imageCounts = context.Images.Where(Function(i) ids.Contains(i.DocumentId) AndAlso Not i.IsPrivate).GroupBy(Function(i) i.DocumentId).
                Select(Function(g) New With {.DocumentId = g.Key, .Count = g.Count()}).ToDictionary(Function(g) g.DocumentId, Function(g) g.Count)
            ' Outside an NDRIN export, a document with no public image stays in the results, with
            ' ImageCount 0 from GetValueOrDefault.
            Return documents.Where(Function(d) Not criteria.IsForNDRINExport OrElse imageCounts.ContainsKey(d.DocumentId)).
                Select(Function(d) New DocumentExportResult With {.DocumentId = d.DocumentId, .DocumentNumber = d.DocumentNumber, .RecordDate = d.RecordDate,
                    .Book = d.Book, .Page = d.Page, .NumberOfPages = d.NumberOfPages,
                    .Instrument = instruments.GetValueOrDefault(d.DocumentId, String.Empty),
                    .ImageCount = imageCounts.GetValueOrDefault(d.DocumentId)}).ToList()
        End Using
    End Function

    Public Function GetDocumentForExtract(documentID As Integer) As DocumentExtract
        Using context = CreateContext()
            Dim document = context.Documents.FirstOrDefault(Function(d) d.DocumentId = documentID)
            ' Returns Nothing when the document doesn't exist.
            If document Is Nothing Then Return Nothing
            ' Instrument names follow SortOrder alone, with no primary-first rule as used
            ' elsewhere.
            Dim instruments = (From di In context.DocumentInstruments Join i In context.Instruments On di.InstrumentId Equals i.InstrumentId
                               Where di.DocumentId = documentID Order By di.SortOrder Select i.Name).ToList()
            ' Grantors and grantees come from _PartyNames. Images include private ones, in page
            ' order.
            Return New DocumentExtract With {.Document = document, .Instruments = instruments,
                .Grantors = _PartyNames(context, documentID, PartyTypes.Grantor), .Grantees = _PartyNames(context, documentID, PartyTypes.Grantee),
                .Images = context.Images.Where(Function(i) i.DocumentId = documentID).OrderBy(Function(i) i.PageNumber).ToList()}
        End Using
    End Function
#End Region
#Region " Related "
    Public Sub UpdateSVQSourceFromParentDocument(parentDocumentID As Integer, svqDocumentNumber As String)
        Using context = CreateContext()
            ' SourceId is nullable here, so a parent that doesn't exist yields Nothing and the
            ' matching documents get their source cleared.
            Dim parentSourceId = context.Documents.Where(Function(d) d.DocumentId = parentDocumentID).Select(Function(d) d.SourceId).FirstOrDefault()
            ' ExecuteUpdate writes in SQL without loading rows, and reaches every document with
            ' that number in any department.
            context.Documents.Where(Function(d) d.DocumentNumber = svqDocumentNumber).ExecuteUpdate(Sub(s) s.SetProperty(Function(d) d.SourceId, parentSourceId))
        End Using
    End Sub
#End Region
#Region " Book Types And Labels "
    Public Function SaveBookType(bookType As BookType, doValidation As Boolean, bookLabel As String) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                ' The label builds the messages: with bookLabel Book, the field is called Book
                ' type. Names are compared as stored, without the lowercasing that SaveDepartment
                ' applies.
                items.AddRange(_ValidateName($"{bookLabel} type", bookType.Name, context.BookTypes.Any(Function(b) b.Name = bookType.Name AndAlso b.BookTypeId <> bookType.BookTypeId)))
                ' The three automatic-book checks apply only when AutoBook is set. NameOf gives
                ' the failing property's name, such as MaxPages.
                If bookType.AutoBook Then
                    If String.IsNullOrWhiteSpace(bookType.CurrentBook) Then items.Add(New ValidationItem(NameOf(bookType.CurrentBook), $"The current {bookLabel} is required for an automatic {bookLabel}."))
                    If bookType.MaxPages <= 0 Then items.Add(New ValidationItem(NameOf(bookType.MaxPages), $"The pages in a {bookLabel} must be greater than zero."))
                    If bookType.NextAvailablePage <= 0 Then items.Add(New ValidationItem(NameOf(bookType.NextAvailablePage), "The next available page must be greater than zero."))
                End If
                ' Nothing is saved once any check has failed.
                If items.Count > 0 Then Return items
            End If
            ' Update adds a row whose key is still 0.
            context.BookTypes.Update(bookType)
            context.SaveChanges()
        End Using
        Return items
    End Function

    Public Function GetBookType(bookTypeID As Integer) As BookType
        Using context = CreateContext()
            Return context.BookTypes.FirstOrDefault(Function(b) b.BookTypeId = bookTypeID)
        End Using
    End Function

    Public Function GetBookTypesList() As List(Of BookTypeListItem)
        Using context = CreateContext()
            ' Projected in SQL and sorted by name.
            Return context.BookTypes.OrderBy(Function(b) b.Name).Select(Function(b) New BookTypeListItem With {.BookTypeId = b.BookTypeId, .Name = b.Name,
                .AutoBook = b.AutoBook, .CurrentBook = b.CurrentBook, .NextAvailablePage = b.NextAvailablePage}).ToList()
        End Using
    End Function

    Public Function GetBookTypeComboBoxItems(criteria As BookTypeCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            ' Only active book types are offered.
            Dim items = context.BookTypes.Where(Function(b) b.Active).OrderBy(Function(b) b.Name).Select(Function(b) New StandardComboBoxItem(b.BookTypeId, b.Name)).ToList()
            ' A Nothing text becomes an empty string. The item, with value 0, goes in after
            ' sorting so it stays first.
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, String.Empty)))
            Return items
        End Using
    End Function

    Public Sub DeleteBookType(bookTypeID As Integer)
        Using context = CreateContext()
            ' Deleted in SQL without loading; an unknown id deletes nothing.
            context.BookTypes.Where(Function(b) b.BookTypeId = bookTypeID).ExecuteDelete()
        End Using
    End Sub

    Public Function HasAnyAutoBook() As Boolean
        Using context = CreateContext()
            ' Only active automatic book types count.
            Return context.BookTypes.Any(Function(b) b.AutoBook AndAlso b.Active)
        End Using
    End Function

    ' A book that rolls automatically and may not run over goes on at page 1 of the next book.
    Public Function GetBookTypeAutoRollInfo(currentBookNumber As String, currentPageNumber As String, nextAvailablePage As Integer, autoRoll As Boolean, allowOverage As Boolean, maxPages As Integer, pages As Integer, incrementType As IncrementTypes) As AutoRollInfo
        ' The start page is nextAvailablePage when it is positive. Otherwise it is the current
        ' page when that parses as a whole number, and otherwise 1. So 0 with 12a gives 1, and 0
        ' with 37 gives 37.
        Dim startPage As Integer = If(nextAvailablePage > 0, nextAvailablePage, If(Integer.TryParse(currentPageNumber, Nothing), CInt(currentPageNumber), 1))
        ' The check is on the last page the document would take. Start 498 with 5 pages ends at
        ' 502, past a maximum of 500, so the document moves to page 1 of the next book and the
        ' next free page is 6. A maxPages of 0 turns the check off.
        If autoRoll AndAlso Not allowOverage AndAlso maxPages > 0 AndAlso startPage + pages - 1 > maxPages Then
            Return New AutoRollInfo With {.BookNumber = _NextBook(currentBookNumber, incrementType), .PageNumber = "1", .NextAvailablePage = 1 + pages, .RolledOver = True}
        End If
        ' Otherwise the book stays the same: start 496 with 5 pages ends on 500, and the next free
        ' page is 501.
        Return New AutoRollInfo With {.BookNumber = currentBookNumber, .PageNumber = startPage.ToString(), .NextAvailablePage = startPage + pages}
    End Function

    Public Function GetBookLabel() As String
        ' Each label is a global option; a missing or blank value gives the default.
        Return _GlobalOption("book_label", "Book")
    End Function

    Public Function GetPageLabel() As String
        Return _GlobalOption("page_label", "Page")
    End Function

    Public Function GetVolCertLabel() As String
        Return _GlobalOption("vol_cert_label", "Vol/Cert")
    End Function
#End Region
#Region " Sources And Return Methods "
    Public Function GetSources() As List(Of DocumentSource)
        Using context = CreateContext()
            Return context.Sources.OrderBy(Function(s) s.Name).ToList()
        End Using
    End Function

    Public Function GetSourceName(sourceId As Integer) As String
        Using context = CreateContext()
            ' Returns an empty string when the id matches no source.
            Return If(context.Sources.Where(Function(s) s.SourceId = sourceId).Select(Function(s) s.Name).FirstOrDefault(), String.Empty)
        End Using
    End Function

    Public Function GetReturnMethods() As List(Of DocumentReturnMethod)
        Using context = CreateContext()
            Return context.ReturnMethods.OrderBy(Function(r) r.Name).ToList()
        End Using
    End Function

    Public Function GetReturnMethodName(returnMethodId As Integer) As String
        Using context = CreateContext()
            Return If(context.ReturnMethods.Where(Function(r) r.ReturnMethodId = returnMethodId).Select(Function(r) r.Name).FirstOrDefault(), String.Empty)
        End Using
    End Function

    Public Function GetReturnMethodsForSelection(criteria As ReturnMethodCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            ' With no SourceId in the criteria, every method is offered. With one, say 4, the
            ' methods tied to source 4 and those tied to no source are offered.
            Dim items = context.ReturnMethods.Where(Function(r) Not criteria.SourceId.HasValue OrElse r.SourceId Is Nothing OrElse r.SourceId = criteria.SourceId).OrderBy(Function(r) r.Name).Select(Function(r) New StandardComboBoxItem(r.ReturnMethodId, r.Name)).ToList()
            ' As with book types, a Nothing text becomes empty and the item with value 0 stays
            ' first.
            If criteria.IncludeAdditionalItemFirst Then items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, String.Empty)))
            Return items
        End Using
    End Function

    ' Stored rows missing from a list go; Update adds those with id 0 and updates the rest.
    Public Sub UpdateSourcesAndReturnMethods(documentSources As List(Of DocumentSource), documentReturnMethods As List(Of DocumentReturnMethod))
        Using context = CreateContext()
            ' Every id in the lists is kept, including 0 for new rows, which matches no stored row
            ' anyway.
            Dim keepSources = documentSources.Select(Function(s) s.SourceId).ToList()
            Dim keepMethods = documentReturnMethods.Select(Function(r) r.ReturnMethodId).ToList()
            ' RemoveRange enumerates these queries immediately, loading each row that is to be
            ' removed. An empty list removes every stored row.
            context.Sources.RemoveRange(context.Sources.Where(Function(s) Not keepSources.Contains(s.SourceId)))
            context.ReturnMethods.RemoveRange(context.ReturnMethods.Where(Function(r) Not keepMethods.Contains(r.ReturnMethodId)))
            ' Two entries with the same id make UpdateRange throw, because one context tracks a
            ' single instance per key.
            context.Sources.UpdateRange(documentSources)
            context.ReturnMethods.UpdateRange(documentReturnMethods)
            ' One SaveChanges writes the deletions, updates and inserts together in EF's own
            ' transaction, so they all succeed or none do.
            context.SaveChanges()
        End Using
    End Sub

    Public Function ValidateDocumentSource(documentSource As DocumentSource) As List(Of ValidationItem)
        Using context = CreateContext()
            ' A blank name fails first, then a name equal to another source's. The source's own id
            ' is excluded, so it may keep its name.
            Return _ValidateName("source", documentSource.Name, context.Sources.Any(Function(s) s.Name = documentSource.Name AndAlso s.SourceId <> documentSource.SourceId))
        End Using
    End Function

    Public Function ValidateDocumentReturnMethod(returnMethod As DocumentReturnMethod) As List(Of ValidationItem)
        Using context = CreateContext()
            ' The same rule applies to return methods.
            Return _ValidateName("return method", returnMethod.Name, context.ReturnMethods.Any(Function(r) r.Name = returnMethod.Name AndAlso r.ReturnMethodId <> returnMethod.ReturnMethodId))
        End Using
    End Function
#End Region
#Region " Images Of Documents "
    Public Function GetDocumentImagesForDocuments(criteria As GetDocumentImagesCriteria) As List(Of DocumentImage)
        ' Read before the context opens, through another processor with its own connection.
        Dim resourcePath As String = _GlobalOption("resource_path", String.Empty)
        Using context = CreateContext()
            ' Nothing for the ids becomes an empty list, which yields no images.
            Dim ids = If(criteria.DocumentIds, New List(Of Integer))
            ' The join adds each image's document number. Rows come sorted by number, then page,
            ' and private images are included only when asked for.
            Dim rows = (From i In context.Images Join d In context.Documents On i.DocumentId Equals d.DocumentId
                        Where ids.Contains(i.DocumentId) AndAlso (criteria.IncludePrivateImages OrElse Not i.IsPrivate)
                        Order By d.DocumentNumber, i.PageNumber Select i, d.DocumentNumber).ToList()
            Return rows.Select(Function(r) New DocumentImage With {.DocumentId = r.i.DocumentId, .DocumentNumber = r.DocumentNumber, .ImageId = r.i.ImageId,
                .PageNumber = r.i.PageNumber, .IsPrivate = r.i.IsPrivate, .FullPath = ImageProcessor.FullPath(resourcePath, r.i)}).ToList()
        End Using
    End Function

    Public Function GetTotalImageCountForDocuments(documentIds As List(Of Integer), includePrivateImages As Boolean) As Integer
        Using context = CreateContext()
            ' Counted in SQL without loading any images.
            Return context.Images.Count(Function(i) documentIds.Contains(i.DocumentId) AndAlso (includePrivateImages OrElse Not i.IsPrivate))
        End Using
    End Function

    Public Function DoDocumentsContainOnlyPrivateImages(documentIds As List(Of Integer)) As Boolean
        ' Uses two counts: 3 images with 0 public gives True, and no images at all gives False.
        Return GetTotalImageCountForDocuments(documentIds, True) > 0 AndAlso GetTotalImageCountForDocuments(documentIds, False) = 0
    End Function

    Public Function DoDocumentsContainAnyPrivateImages(documentIds As List(Of Integer)) As Boolean
        ' Any private image makes the full count exceed the public count, so 3 against 2 gives
        ' True.
        Return GetTotalImageCountForDocuments(documentIds, True) > GetTotalImageCountForDocuments(documentIds, False)
    End Function
#End Region
#Region " Assessor Numbers "
    Public Function GetAssessorNumbersByDocumentId(criteria As AssessorNumberCriteria) As List(Of AssessorNumber)
        Using context = CreateContext()
            Return context.AssessorNumbers.Where(Function(a) a.DocumentId = criteria.DocumentId).OrderBy(Function(a) a.AssessorNumberId).ToList()
        End Using
    End Function

    Public Function GetAssessorNumberID(assessorNumber As String, documentId As Integer) As Integer
        Using context = CreateContext()
            ' Returns 0 when the document has no such assessor number.
            Return context.AssessorNumbers.Where(Function(a) a.DocumentId = documentId AndAlso a.Number = assessorNumber).Select(Function(a) a.AssessorNumberId).FirstOrDefault()
        End Using
    End Function
#End Region
#Region " Where A Document Stands "
    ' The number of the receipt that holds the document; empty when none does.
    Public Function IsDocumentAssociatedWithReceipt(documentId As Integer) As String
        Using context = CreateContext()
            ' For a scalar type, SqlQuery reads the column named Value, hence the alias, and
            ' documentId goes in as a parameter. When several receipts hold the document, the
            ' lowest receipt_id wins.
            Return If(context.Database.SqlQuery(Of String)($"SELECT r.receipt_number AS ""Value"" FROM receipt_items i JOIN receipts r ON r.receipt_id = i.receipt_id WHERE i.document_id = {documentId} ORDER BY r.receipt_id").FirstOrDefault(), String.Empty)
        End Using
    End Function

    Public Function IsDocumentFlaggedForIDoc(documentId As Integer) As Boolean
        ' Returns False when the document doesn't exist.
        Return If(GetDocumentEntity(documentId)?.FlaggedForIDoc, False)
    End Function

    Public Function IsDocumentInPublicPrintQueue(documentId As Integer) As Boolean
        Using context = CreateContext()
            ' count(*) is bigint in PostgreSQL, so ::int makes it fit an Integer. A count always
            ' returns one row, so Single always finds exactly one.
            Return context.Database.SqlQuery(Of Integer)($"SELECT count(*)::int AS ""Value"" FROM print_queue_items i JOIN print_queues q ON q.print_queue_id = i.print_queue_id WHERE q.is_public AND i.document_id = {documentId}").Single() > 0
        End Using
    End Function

    Public Function IsAnyReceiptDocumentInPublicPrintQueue(receiptId As Integer) As Boolean
        Using context = CreateContext()
            ' Joins the receipt's items to public queue items on document_id. True when any of the
            ' receipt's documents sits in a public queue.
            Return context.Database.SqlQuery(Of Integer)($"SELECT count(*)::int AS ""Value"" FROM receipt_items r JOIN print_queue_items i ON i.document_id = r.document_id JOIN print_queues q ON q.print_queue_id = i.print_queue_id WHERE q.is_public AND r.receipt_id = {receiptId}").Single() > 0
        End Using
    End Function

    Public Function IsPT55SequenceNumberUsed(sequenceNumber As String, docIDToIgnore As Integer) As Boolean
        Using context = CreateContext()
            ' The document being edited is excluded, so it may keep its own sequence number.
            Return context.Documents.Any(Function(d) d.Pt55SequenceNumber = sequenceNumber AndAlso d.DocumentId <> docIDToIgnore)
        End Using
    End Function

    Public Sub ClearReleasedByOnDocuments(documentsToClearReleasedByField As List(Of String))
        Using context = CreateContext()
            ' CStr(Nothing) gives SetProperty a typed null string. The update runs in SQL and
            ' reaches every document with a listed number, across all departments.
            context.Documents.Where(Function(d) documentsToClearReleasedByField.Contains(d.DocumentNumber)).ExecuteUpdate(Sub(s) s.SetProperty(Function(d) d.ReleasedBy, CStr(Nothing)))
        End Using
    End Sub
#End Region
#Region " Resync And Truncate "
    ' Unless only counting, the modified date becomes now so that the next sync takes the documents again.
    Public Function ResetModifiedDate(criteria As DocumentResyncCriteria) As DocumentResyncResult
        Using context = CreateContext()
            ' Rows are loaded tracked, so the change made in the loop can be saved.
            Dim documents = _InRange(context.Documents, criteria.RecordDateStart, criteria.RecordDateEnd, criteria.DepartmentIds).OrderBy(Function(d) d.DocumentId).ToList()
            If Not criteria.CountOnly Then
                ' One timestamp is taken once and used for all, so every reset document carries
                ' the same value.
                Dim modified As Date = Now
                documents.ForEach(Sub(d) d.LastModifiedDate = modified)
                context.SaveChanges()
            End If
            ' With CountOnly, the same list comes back unchanged.
            Return New DocumentResyncResult With {.Count = documents.Count, .Documents = documents}
        End Using
    End Function

    Public Function TruncateDocumentDataWithChildren() As String
        Using context = CreateContext()
            ' Both counts are taken before truncating, for the message.
            Dim documentCount As Integer = context.Documents.Count()
            Dim imageCount As Integer = context.Images.Count()
            ' One TRUNCATE empties all eight tables together. RESTART IDENTITY resets their
            ' sequences, so new ids start over.
            context.Database.ExecuteSqlRaw("TRUNCATE documents, document_instruments, images, related_documents, assessor_numbers, document_classes, parties, legals RESTART IDENTITY")
            Return $"Removed {documentCount} documents and {imageCount} images, with their instruments, parties, legals, related documents, assessor numbers and classes."
        End Using
    End Function
#End Region
#Region " Private Methods "
    Private Sub _UpdateDocument(documentId As Integer, change As Action(Of DocumentEntity))
        Using context = CreateContext()
            ' Loaded tracked, so SaveChanges writes only the columns the change touched.
            Dim document = context.Documents.FirstOrDefault(Function(d) d.DocumentId = documentId)
            ' A missing document is skipped without error.
            If document Is Nothing Then Return
            change(document)
            context.SaveChanges()
        End Using
    End Sub

    Private Shared Function _ByNumber(context As DocuProContext, documentNumber As String, departmentFilter As Integer?) As IQueryable(Of DocumentEntity)
        ' Exact match on the number. The query is returned unexecuted, so callers add ordering,
        ' Any or First.
        Dim query = context.Documents.Where(Function(d) d.DocumentNumber = documentNumber)
        If departmentFilter.HasValue Then query = query.Where(Function(d) d.DepartmentId = departmentFilter.Value)
        Return query
    End Function

    Private Shared Function _InRange(documents As IQueryable(Of DocumentEntity), startDate As Date?, endDate As Date?, departmentIds As List(Of Integer)) As IQueryable(Of DocumentEntity)
        ' The start date is inclusive.
        If startDate.HasValue Then documents = documents.Where(Function(d) d.RecordDate >= startDate.Value)
        ' An end date without a time takes in the whole of that day.
        If endDate.HasValue Then
            ' An end at midnight moves the bound to the next midnight, which takes in a record at
            ' 23:59. An end with time 14:30 adds one tick, so a record at exactly 14:30 still
            ' counts.
            Dim before As Date = If(endDate.Value.TimeOfDay = TimeSpan.Zero, endDate.Value.AddDays(1), endDate.Value.AddTicks(1))
            ' Documents without a record date fail either comparison and drop out.
            documents = documents.Where(Function(d) d.RecordDate < before)
        End If
        ' Nothing or an empty list means every department. This differs from a DocumentIds list,
        ' where an empty list matches nothing.
        If departmentIds IsNot Nothing AndAlso departmentIds.Count > 0 Then documents = documents.Where(Function(d) departmentIds.Contains(d.DepartmentId))
        Return documents
    End Function

    Private Shared Function _Search(Of T)(context As DocuProContext, criteria As DocumentSearchCriteria(Of T)) As IQueryable(Of DocumentEntity)
        Dim query = _InRange(context.Documents, criteria.RecordDateStart, criteria.RecordDateEnd, criteria.DepartmentIds)
        If criteria.DocumentIds IsNot Nothing Then query = query.Where(Function(d) criteria.DocumentIds.Contains(d.DocumentId))
        ' A prefix match: A12 finds A12, A123 and A12-7.
        If Not String.IsNullOrWhiteSpace(criteria.DocumentNumber) Then query = query.Where(Function(d) d.DocumentNumber.StartsWith(criteria.DocumentNumber))
        Return query
    End Function

    Private Shared Function _PrimaryInstrumentNames(context As DocuProContext, documentIds As List(Of Integer)) As Dictionary(Of Integer, String)
        ' One query covers all the documents; the same choice as
        ' GetPrimaryDocumentInstrumentEntity is then made in memory for each document.
        Dim rows = (From di In context.DocumentInstruments Join i In context.Instruments On di.InstrumentId Equals i.InstrumentId
                    Where documentIds.Contains(di.DocumentId)
                    Select di.DocumentId, di.IsPrimary, di.SortOrder, i.Name).ToList()
        ' Primary comes first, then the lowest SortOrder. Of X at sort 2 marked primary and Y at
        ' sort 1, X wins; without a primary mark, Y would. Documents without instruments are
        ' absent from the result, and callers fall back to an empty string.
        Return rows.GroupBy(Function(r) r.DocumentId).ToDictionary(Function(g) g.Key,
            Function(g) g.OrderByDescending(Function(r) r.IsPrimary).ThenBy(Function(r) r.SortOrder).First().Name)
    End Function

    ' Last name first: "SMITH, JOHN A".
    Private Shared Function _PartyNames(context As DocuProContext, documentId As Integer, partyType As PartyTypes) As List(Of String)
        ' The enum goes in as its Integer value, matching the party_type column.
        Dim typeValue As Integer = partyType
        ' nullif turns blanks into NULL and concat_ws skips NULLs, so no stray separator is left.
        ' LAST with a blank first and middle name gives LAST, and a blank last name gives FIRST
        ' MIDDLE alone. Parties come in sort_order, then party_id.
        Return context.Database.SqlQuery(Of String)($"SELECT concat_ws(', ', nullif(last_name, ''), nullif(concat_ws(' ', nullif(first_name, ''), nullif(middle_name, '')), '')) AS ""Value"" FROM parties WHERE document_id = {documentId} AND party_type = {typeValue} ORDER BY sort_order, party_id").ToList()
    End Function

    Private Shared Function _ValidateName(what As String, name As String, taken As Boolean) As List(Of ValidationItem)
        ' Returns at most one item. A blank name is reported before a taken one, which reads like:
        ' The source Mail already exists.
        If String.IsNullOrWhiteSpace(name) Then Return New List(Of ValidationItem) From {New ValidationItem("Name", $"A {what} name is required.")}
        If taken Then Return New List(Of ValidationItem) From {New ValidationItem("Name", $"The {what} {name} already exists.")}
        Return New List(Of ValidationItem)
    End Function

    Private Function _GlobalOption(optionKey As String, defaultValue As String) As String
        ' Creates a new UtilitiesProcessor for each call, on the same connection string.
        Dim value As String = New UtilitiesProcessor(ConnectionString).GetGlobalOption(optionKey)
        ' Nothing, empty or whitespace gives the default.
        Return If(String.IsNullOrWhiteSpace(value), defaultValue, value)
    End Function

    Private Shared Function _NextBook(currentBook As String, incrementType As IncrementTypes) As String
        ' Nothing becomes an empty string, and spaces around the book are dropped.
        Dim book As String = If(currentBook, String.Empty).Trim()
        If incrementType = IncrementTypes.Alphabetic Then
            ' Letters count on like columns of a sheet: A, B, ... Z, AA, AB ...
            Dim letters = book.ToUpperInvariant().ToCharArray()
            ' Working from the last letter leftward, each Z turns to A and carries. AZ gives BA,
            ' and az also gives BA after uppercasing.
            For index As Integer = letters.Length - 1 To 0 Step -1
                If letters(index) <> "Z"c Then
                    letters(index) = ChrW(AscW(letters(index)) + 1)
                    Return New String(letters)
                End If
                letters(index) = "A"c
            Next
            ' Reached only when every letter was Z: ZZ gives AAA, and an empty book gives A.
            Return "A" & New String(letters)
        End If
        ' Numeric: the trailing number goes up by one, keeping any prefix and its width.
        Dim digits As Integer = book.Length - book.TrimEnd("0123456789".ToCharArray()).Length
        ' With no trailing digits, B gives B1 and an empty book gives 1.
        If digits = 0 Then Return book & "1"
        Dim number As Long = Long.Parse(book.Substring(book.Length - digits)) + 1
        Return book.Substring(0, book.Length - digits) & number.ToString().PadLeft(digits, "0"c)
    End Function
#End Region
End Class
