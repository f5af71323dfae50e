Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Reports.Criteria
Imports DocuProCommon.Reports.DesignerObjects
Imports DocuProCommon.Reports.POCO
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' The data behind the office's reports: fee and reception, index, receipts, adjustments, revenue,
''' report definitions, business registrations and pistol licences, birth and death records, and
''' the auto-index audit. Other areas' tables are read through SQL of their own.
''' </summary>
Partial Public Class ReportsProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Fee And Reception "
    ''' <summary>The recorded documents the criteria select, each with its instruments and fees.</summary>
    Public Function GetFeeAndReceptionReportDocuments(criteria As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem)) As List(Of FeeAndReceptionReportDocument)
        Return _FeeAndReceptionItems(criteria).GroupBy(Function(i) i.DocumentId).Select(Function(g) New FeeAndReceptionReportDocument With {
            .DocumentId = g.Key, .DocumentNumber = g.First().DocumentNumber, .RecordedDate = g.First().RecordedDate,
            .Book = g.First().Book, .Page = g.First().Page, .NumberOfPages = g.First().NumberOfPages,
            .CustomerName = g.First().CustomerName, .DepartmentName = g.First().DepartmentName, .BookTypeName = g.First().BookTypeName,
            .Instruments = String.Join(", ", g.Where(Function(i) i.InstrumentName IsNot Nothing).Select(Function(i) i.InstrumentName)),
            .Fees = g.First().Fees}).ToList()
    End Function

    Public Function GetFeeAndReceptionReportDocumentIds(criteria As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem)) As List(Of Integer)
        Return _FeeAndReceptionItems(criteria).Select(Function(i) i.DocumentId).Distinct().ToList()
    End Function

    ''' <summary>Grantors or grantees of the documents, named as the criteria say, with their addresses.</summary>
    Public Function GetFeeAndReceptioniReportParties(criteria As PartyCriteria) As List(Of FeeAndReceptionReportParty)
        Dim parties = New PartyProcessor(ConnectionString).GetPartiesByDocumentId(criteria)
        Dim partyIds As Integer() = parties.Select(Function(p) p.PartyId).ToArray()
        Dim addresses As Dictionary(Of Integer, String)
        Using context = CreateContext()
            addresses = context.Database.SqlQuery(Of PartyAddressRow)($"SELECT party_id, address FROM parties WHERE party_id = ANY({partyIds})").
                ToDictionary(Function(r) r.PartyId, Function(r) r.Address)
        End Using
        Return parties.Select(Function(p) New FeeAndReceptionReportParty With {.DocumentId = p.DocumentId, .PartyType = p.PartyType,
            .IsPrimary = p.IsPrimary, .Name = p.Name, .Address = addresses.GetValueOrDefault(p.PartyId)}).ToList()
    End Function

    ''' <summary>Per instrument: how many of the documents carry it, and their pages.</summary>
    Public Function GetFeeAndReceptionReportInstrumentSummaries(documentIds As List(Of Integer)) As List(Of FeeAndReceptionReportInstrumentSummary)
        Dim ids As Integer() = If(documentIds, New List(Of Integer)).ToArray()
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of FeeAndReceptionReportInstrumentSummary)($"
                SELECT i.instrument_id, i.name AS instrument_name, count(DISTINCT d.document_id)::int AS document_count,
                    coalesce(sum(d.number_of_pages), 0)::int AS page_count
                FROM document_instruments di JOIN instruments i ON i.instrument_id = di.instrument_id
                JOIN documents d ON d.document_id = di.document_id
                WHERE di.document_id = ANY({ids}) GROUP BY i.instrument_id, i.name ORDER BY i.name").ToList()
        End Using
    End Function
#End Region
#Region " Index "
    ''' <summary>The parties of the documents recorded in the range, by name ("LAST, FIRST MIDDLE").</summary>
    Public Function GetIndexReportData(criteria As IndexReportCriteria) As IndexReportData
        Dim startDate As Date? = criteria.StartDate?.Date, endDate As Date? = criteria.EndDate?.Date.AddDays(1)
        Dim partyType As Integer? = CType(criteria.PartyType, Integer?)
        Dim namePrefix As String = If(String.IsNullOrWhiteSpace(criteria.Name), Nothing, criteria.Name.Trim() & "%")
        Dim rows As List(Of IndexPartyRow)
        Using context = CreateContext()
            rows = context.Database.SqlQuery(Of IndexPartyRow)($"
                SELECT p.document_id, p.party_type, p.last_name, p.first_name, p.middle_name, d.document_number, d.recorded_date, d.book, d.page,
                    (SELECT string_agg(i.name, ', ' ORDER BY di.document_instrument_id) FROM document_instruments di
                     JOIN instruments i ON i.instrument_id = di.instrument_id WHERE di.document_id = d.document_id) AS instruments
                FROM parties p JOIN documents d ON d.document_id = p.document_id
                WHERE d.recorded_date IS NOT NULL
                    AND ({startDate}::timestamp IS NULL OR d.recorded_date >= {startDate}) AND ({endDate}::timestamp IS NULL OR d.recorded_date < {endDate})
                    AND ({partyType}::integer IS NULL OR p.party_type = {partyType}) AND ({namePrefix}::text IS NULL OR p.last_name ILIKE {namePrefix})").ToList()
        End Using
        Dim items = rows.Select(Function(r) New IndexReportItem With {.Name = _IndexName(r), .PartyType = CType(r.PartyType, PartyTypes),
            .DocumentId = r.DocumentId, .DocumentNumber = r.DocumentNumber, .RecordedDate = r.RecordedDate, .Book = r.Book, .Page = r.Page,
            .Instruments = If(r.Instruments, String.Empty)})
        Return New IndexReportData With {.Items = items.OrderBy(Function(i) i.Name, StringComparer.OrdinalIgnoreCase).ThenBy(Function(i) i.RecordedDate).ThenBy(Function(i) i.DocumentId).ToList()}
    End Function
#End Region
#Region " Receipts And Adjustments "
    ''' <summary>The receipt with its items; Nothing when there is no such receipt.</summary>
    Public Function GetReceiptReportData(receiptId As Integer) As ReceiptDesignerDataItem
        Using context = CreateContext()
            Dim header = context.Database.SqlQuery(Of ReceiptHeaderRow)($"
                SELECT r.receipt_id, r.receipt_number, r.receipt_date, c.name AS customer_name, coalesce(u.full_name, u.user_name) AS user_name
                FROM receipts r LEFT JOIN customers c ON c.customer_id = r.customer_id LEFT JOIN users u ON u.user_id = r.user_id
                WHERE r.receipt_id = {receiptId}").ToList().SingleOrDefault()
            If header Is Nothing Then Return Nothing
            Dim items = context.Database.SqlQuery(Of ReceiptDesignerLineItem)($"
                SELECT ri.description, d.document_number, a.name AS account_name, coalesce(ri.amount, 0) AS amount
                FROM receipt_items ri LEFT JOIN documents d ON d.document_id = ri.document_id LEFT JOIN accounts a ON a.account_id = ri.account_id
                WHERE ri.receipt_id = {receiptId} ORDER BY ri.receipt_item_id").ToList()
            Return New ReceiptDesignerDataItem With {.ReceiptId = header.ReceiptId, .ReceiptNumber = header.ReceiptNumber, .ReceiptDate = header.ReceiptDate,
                .CustomerName = header.CustomerName, .UserName = header.UserName, .Items = items, .Total = items.Sum(Function(i) i.Amount)}
        End Using
    End Function

    Public Function GetReceiptReportDataByReceiptNumber(receiptNumber As String) As ReceiptDesignerDataItem
        Dim receiptId As Integer?
        Using context = CreateContext()
            receiptId = context.Database.SqlQuery(Of NullableIdRow)($"SELECT receipt_id AS id FROM receipts WHERE receipt_number = {receiptNumber}").ToList().FirstOrDefault()?.Id
        End Using
        Return If(receiptId.HasValue, GetReceiptReportData(receiptId.Value), Nothing)
    End Function

    Public Function GetReceiptAdjustmentReportItems(criteria As AdjustmentReportCriteria) As List(Of AdjustmentReportItem)
        Dim startDate As Date? = criteria.StartDate?.Date, endDate As Date? = criteria.EndDate?.Date.AddDays(1), userId As Integer? = criteria.UserId
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of AdjustmentReportItem)($"
                SELECT a.adjustment_id, a.adjustment_transaction_id, r.receipt_number, acc.name AS account_name, coalesce(a.amount, 0) AS amount,
                    a.adjustment_date, coalesce(u.full_name, u.user_name) AS user_name, a.affects_cash, a.reason
                FROM adjustments a LEFT JOIN receipts r ON r.receipt_id = a.receipt_id LEFT JOIN accounts acc ON acc.account_id = a.account_id
                LEFT JOIN users u ON u.user_id = a.user_id
                WHERE ({startDate}::timestamp IS NULL OR a.adjustment_date >= {startDate}) AND ({endDate}::timestamp IS NULL OR a.adjustment_date < {endDate})
                    AND ({userId}::integer IS NULL OR a.user_id = {userId})
                ORDER BY a.adjustment_date, a.adjustment_id").ToList()
        End Using
    End Function

    ''' <summary>The adjustments of the transactions totalled by account; only those that do or don't affect cash when asked.</summary>
    Public Function GetReceiptAdjustmentSummaryItems(adjustmentTransactionIds As List(Of String), affectsCash As Boolean?) As List(Of AdjustmentSummaryItem)
        Dim ids As String() = adjustmentTransactionIds.ToArray()
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of AdjustmentSummaryItem)($"
                SELECT coalesce(acc.name, '') AS account_name, coalesce(sum(a.amount), 0) AS amount, count(*)::int AS adjustment_count
                FROM adjustments a LEFT JOIN accounts acc ON acc.account_id = a.account_id
                WHERE a.adjustment_transaction_id = ANY({ids}) AND ({affectsCash}::boolean IS NULL OR a.affects_cash = {affectsCash})
                GROUP BY acc.name ORDER BY 1").ToList()
        End Using
    End Function

    ''' <summary>Receipts of the date range totalled by revenue account, with the pages and instruments of the documents paid for when asked.</summary>
    Public Function GetRevenueSummaryReportData(criteria As RevenueSummaryReportCriteria(Of RevenueSummaryReportItem)) As List(Of RevenueSummaryReportItem)
        Dim startDate As Date = criteria.StartDate.Date, endDate As Date = criteria.EndDate.Date.AddDays(1)
        Dim rows As List(Of RevenueItemRow)
        Using context = CreateContext()
            rows = context.Database.SqlQuery(Of RevenueItemRow)($"
                SELECT a.account_id, a.name AS account_name, coalesce(ri.amount, 0) AS amount, ri.document_id, coalesce(d.number_of_pages, 0) AS pages,
                    (SELECT count(*) FROM document_instruments di WHERE di.document_id = ri.document_id)::int AS instruments
                FROM receipt_items ri JOIN receipts r ON r.receipt_id = ri.receipt_id JOIN accounts a ON a.account_id = ri.account_id
                LEFT JOIN documents d ON d.document_id = ri.document_id
                WHERE a.is_revenue AND r.receipt_date >= {startDate} AND r.receipt_date < {endDate}").ToList()
        End Using
        Return rows.GroupBy(Function(r) r.AccountId).Select(Function(g)
                                                                ' A document paid for by several items counts once.
                                                                Dim documents = g.Where(Function(r) r.DocumentId.HasValue).GroupBy(Function(r) r.DocumentId).Select(Function(d) d.First()).ToList()
                                                                Return New RevenueSummaryReportItem With {.AccountId = g.Key, .AccountName = g.First().AccountName, .Amount = g.Sum(Function(r) r.Amount),
                                                                    .NumberOfPages = If(criteria.ShowNumberOfPages, documents.Sum(Function(r) r.Pages), CType(Nothing, Integer?)),
                                                                    .NumberOfInstruments = If(criteria.ShowNumberOfInstruments, documents.Sum(Function(r) r.Instruments), CType(Nothing, Integer?))}
                                                            End Function).OrderBy(Function(i) i.AccountName).ToList()
    End Function
#End Region
#Region " Report Definitions "
    ''' <summary>The top-level definitions of the report type, by name.</summary>
    Public Function GetReportDefinitionComboBoxItemsByReportType(reportType As ReportTypes) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return context.ReportDefinitions.Where(Function(r) r.ReportType = reportType AndAlso r.ParentReportDefinitionId Is Nothing).OrderBy(Function(r) r.Name).
                Select(Function(r) New StandardComboBoxItem With {.Value = r.ReportDefinitionId, .Display = r.Name}).ToList()
        End Using
    End Function

    Public Function GetReportLayoutData(reportDefinitionId As Integer) As String
        Return _ReportDefinition(reportDefinitionId).LayoutData
    End Function

    Public Function GetReportName(reportDefinitionId As Integer) As String
        Return _ReportDefinition(reportDefinitionId).Name
    End Function

    Public Function GetReportTypeForReportDefinition(reportDefinitionId As Integer) As ReportTypes
        Return _ReportDefinition(reportDefinitionId).ReportType
    End Function

    ''' <summary>Deletes those of the definitions that are sub-definitions; top-level ones stay.</summary>
    Public Sub RemoveSubdefinitionRecordsForReport(subDefinitionIdsToRemove As List(Of Integer))
        Dim ids = If(subDefinitionIdsToRemove, New List(Of Integer))
        Using context = CreateContext()
            context.ReportDefinitions.Where(Function(r) ids.Contains(r.ReportDefinitionId) AndAlso r.ParentReportDefinitionId IsNot Nothing).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Business Registrations And Pistol Licences "
    Public Function GetBusinessRegistrationReportItem(businessRegistrationId As Integer) As BusinessRegistrationReportItem
        Using context = CreateContext()
            Return context.BusinessRegistrations.AsNoTracking().FirstOrDefault(Function(b) b.BusinessRegistrationId = businessRegistrationId)
        End Using
    End Function

    Public Function GetBusinessRegistrationRenewalReportData(businessRegistrationIds As List(Of Integer)) As List(Of BusinessRegistrationReportItem)
        Using context = CreateContext()
            Return context.BusinessRegistrations.AsNoTracking().Where(Function(b) businessRegistrationIds.Contains(b.BusinessRegistrationId)).
                OrderBy(Function(b) b.BusinessName).ThenBy(Function(b) b.BusinessRegistrationId).ToList()
        End Using
    End Function

    Public Function GetCPLRenewalReportItem(cplId As Integer) As CPLRenewalReportItem
        Using context = CreateContext()
            Return context.ConcealedPistolLicenses.AsNoTracking().FirstOrDefault(Function(c) c.CplId = cplId)
        End Using
    End Function

    Public Function GetCPLRenewalReportData(cplIds As List(Of Integer)) As List(Of CPLRenewalReportItem)
        Using context = CreateContext()
            Return context.ConcealedPistolLicenses.AsNoTracking().Where(Function(c) cplIds.Contains(c.CplId)).
                OrderBy(Function(c) c.LastName).ThenBy(Function(c) c.FirstName).ThenBy(Function(c) c.CplId).ToList()
        End Using
    End Function
#End Region
#Region " Birth And Death Records "
    Public Function GetBirthDeathRecords(criteria As BirthDeathRecordsReportCriteria) As List(Of BirthDeathRecordsData)
        Dim startDate As Date? = criteria.StartDate?.Date, endDate As Date? = criteria.EndDate?.Date.AddDays(1)
        Dim recordType = criteria.RecordType
        Dim lastName As String = If(criteria.LastName, String.Empty).Trim().ToUpper()
        Using context = CreateContext()
            Dim query = context.BirthDeathRecords.AsNoTracking().AsQueryable()
            If recordType.HasValue Then query = query.Where(Function(r) r.RecordType = recordType.Value)
            If startDate.HasValue Then query = query.Where(Function(r) r.EventDate >= startDate.Value)
            If endDate.HasValue Then query = query.Where(Function(r) r.EventDate < endDate.Value)
            If lastName.Length > 0 Then query = query.Where(Function(r) r.LastName.ToUpper().StartsWith(lastName))
            Return query.OrderBy(Function(r) r.LastName).ThenBy(Function(r) r.FirstName).ThenBy(Function(r) r.EventDate).ToList()
        End Using
    End Function

    ''' <summary>The abstract of the death record with this number; Nothing when there is none.</summary>
    Public Function GetDeathAbstract(documentNumber As String) As AbstractOfDeath
        Using context = CreateContext()
            Dim record = _DeathRecords(context, documentNumber).FirstOrDefault()
            If record Is Nothing Then Return Nothing
            Dim maritalStatus = context.MaritalStatusTypes.Where(Function(m) m.MaritalStatusTypeId = record.MaritalStatusTypeId).Select(Function(m) m.Name).FirstOrDefault()
            Dim name As String = String.Join(" ", {record.FirstName, record.MiddleName, record.LastName}.Where(Function(n) Not String.IsNullOrWhiteSpace(n)))
            Return New AbstractOfDeath With {.DocumentNumber = record.DocumentNumber, .DecedentName = name, .DateOfDeath = record.EventDate,
                .PlaceOfDeath = record.Place, .Age = record.Age, .Sex = record.Sex, .MaritalStatus = maritalStatus, .SpouseName = record.SpouseName,
                .CauseOfDeath = record.Cause}
        End Using
    End Function

    Public Function DeathNumberExists(documentNumber As String) As Boolean
        Using context = CreateContext()
            Return _DeathRecords(context, documentNumber).Any()
        End Using
    End Function
#End Region
#Region " Auto-Index Audit "
    ''' <summary>The documents recorded in the range that have at least one auto-indexed legal.</summary>
    Public Function GetAutoIndexDocumentsByRange(criteria As AutoIndexAuditReportCriteria) As List(Of AutoIndexDocument)
        Dim startDate As Date = criteria.StartDate.Date, endDate As Date = criteria.EndDate.Date.AddDays(1)
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of AutoIndexDocument)($"
                SELECT d.document_id, d.document_number, d.recorded_date, count(l.legal_id)::int AS legal_count,
                    count(l.auto_index_item_id)::int AS auto_indexed_legal_count
                FROM documents d JOIN legals l ON l.document_id = d.document_id
                WHERE d.recorded_date >= {startDate} AND d.recorded_date < {endDate}
                GROUP BY d.document_id, d.document_number, d.recorded_date HAVING count(l.auto_index_item_id) > 0
                ORDER BY d.recorded_date, d.document_number").ToList()
        End Using
    End Function

    ''' <summary>For each legal of the document, in order, the auto-index item it came from (Nothing when keyed by hand).</summary>
    Public Function GetAutoIndexedLegalItemIds(documentId As Long) As List(Of Integer?)
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of NullableIdRow)($"SELECT auto_index_item_id AS id FROM legals WHERE document_id = {documentId} ORDER BY sort_order, legal_id").
                ToList().Select(Function(r) r.Id).ToList()
        End Using
    End Function

    Public Function GetRecordedDocumentCount(criteria As AutoIndexAuditReportCriteria) As Integer
        Dim startDate As Date = criteria.StartDate.Date, endDate As Date = criteria.EndDate.Date.AddDays(1)
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of CountRow)($"SELECT count(*)::int AS total FROM documents WHERE recorded_date >= {startDate} AND recorded_date < {endDate}").ToList().Single().Total
        End Using
    End Function
#End Region
#Region " Private Methods "
    Private Function _FeeAndReceptionItems(criteria As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem)) As List(Of FeeAndReceptionReportIntermediateItem)
        Dim startDate As Date? = criteria.StartDate?.Date, endDate As Date? = criteria.EndDate?.Date.AddDays(1)
        Dim customerId = criteria.CustomerId, departmentId = criteria.DepartmentId, bookTypeId = criteria.BookTypeId, instrumentId = criteria.InstrumentId
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of FeeAndReceptionReportIntermediateItem)($"
                SELECT d.document_id, d.document_number, d.recorded_date, d.book, d.page, d.number_of_pages, c.name AS customer_name,
                    dep.name AS department_name, bt.name AS book_type_name, i.name AS instrument_name,
                    coalesce((SELECT sum(ri.amount) FROM receipt_items ri WHERE ri.document_id = d.document_id), 0) AS fees
                FROM documents d LEFT JOIN customers c ON c.customer_id = d.customer_id LEFT JOIN departments dep ON dep.department_id = d.department_id
                LEFT JOIN book_types bt ON bt.book_type_id = d.book_type_id LEFT JOIN document_instruments di ON di.document_id = d.document_id
                LEFT JOIN instruments i ON i.instrument_id = di.instrument_id
                WHERE d.recorded_date IS NOT NULL
                    AND ({startDate}::timestamp IS NULL OR d.recorded_date >= {startDate}) AND ({endDate}::timestamp IS NULL OR d.recorded_date < {endDate})
                    AND ({customerId}::integer IS NULL OR d.customer_id = {customerId}) AND ({departmentId}::integer IS NULL OR d.department_id = {departmentId})
                    AND ({bookTypeId}::integer IS NULL OR d.book_type_id = {bookTypeId})
                    AND ({instrumentId}::integer IS NULL OR EXISTS (SELECT 1 FROM document_instruments x WHERE x.document_id = d.document_id AND x.instrument_id = {instrumentId}))
                ORDER BY d.recorded_date, d.document_number, d.document_id, di.document_instrument_id").ToList()
        End Using
    End Function

    Private Function _ReportDefinition(reportDefinitionId As Integer) As ReportDefinition
        Using context = CreateContext()
            Dim definition = context.ReportDefinitions.AsNoTracking().FirstOrDefault(Function(r) r.ReportDefinitionId = reportDefinitionId)
            If definition Is Nothing Then Throw New ArgumentException($"No report definition has id {reportDefinitionId}.", NameOf(reportDefinitionId))
            Return definition
        End Using
    End Function

    Private Shared Function _DeathRecords(context As DocuProContext, documentNumber As String) As IQueryable(Of BirthDeathRecordsData)
        Dim number As String = If(documentNumber, String.Empty).Trim()
        Return context.BirthDeathRecords.AsNoTracking().Where(Function(r) r.RecordType = BirthDeathRecordTypes.Death AndAlso r.DocumentNumber = number)
    End Function

    Private Shared Function _IndexName(row As IndexPartyRow) As String
        Dim given As String = String.Join(" ", {row.FirstName, row.MiddleName}.Where(Function(n) Not String.IsNullOrWhiteSpace(n)).Select(Function(n) n.Trim()))
        Dim last As String = If(row.LastName, String.Empty).Trim()
        If given.Length = 0 Then Return last
        Return If(last.Length = 0, given, $"{last}, {given}")
    End Function
#End Region
End Class
