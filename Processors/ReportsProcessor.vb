Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Reports.Criteria
Imports DocuProCommon.Reports.DesignerObjects
Imports DocuProCommon.Reports.POCO
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>The data behind the reports, read from other areas' tables.</summary>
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
    ''' <summary>
    ''' Returns one row per document recorded in the date range, ordered by record date then number.
    ''' Instruments are joined in document_instrument_id order. Fees are the sum of the document's
    ''' receipt_items amounts, or 0 when it has none. The customer comes from the receipt that holds
    ''' the document's lowest receipt_item_id. Because of the LEFT JOIN, a document that has no
    ''' receipt still appears, with a null customer. Every interpolated value becomes a query
    ''' parameter.
    ''' </summary>
    Public Function GetFeeAndReceptionReportDocuments(criteria As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem)) As List(Of FeeAndReceptionReportIntermediateItem)
        ' Widens the two optional dates into a half-open interval, so rows on the end date are
        ' still included by the "< Until" test.
        Dim range = _Range(criteria.StartDate, criteria.EndDate)
        ' When CustomerId or DepartmentId is Nothing, its parameter is null, the "::integer IS
        ' NULL" test is true, and that filter drops out. When CustomerId is set, documents without
        ' a customer fail the second test and are left out.
        Return _Query(Of FeeAndReceptionReportIntermediateItem)($"
SELECT d.document_id, d.document_number, d.record_date, d.number_of_pages, c.name AS customer_name, (SELECT string_agg(i.name, ', ' ORDER BY di.document_instrument_id) FROM document_instruments di JOIN instruments i USING (instrument_id) WHERE di.document_id = d.document_id) AS instruments,
 coalesce((SELECT sum(ri.amount) FROM receipt_items ri WHERE ri.document_id = d.document_id), 0) AS fees
FROM documents d LEFT JOIN customers c ON c.customer_id = (SELECT r.customer_id FROM receipt_items ri JOIN receipts r USING (receipt_id) WHERE ri.document_id = d.document_id ORDER BY ri.receipt_item_id LIMIT 1)
WHERE d.record_date >= {range.Start} AND d.record_date < {range.Until}
 AND ({criteria.CustomerId}::integer IS NULL OR c.customer_id = {criteria.CustomerId}) AND ({criteria.DepartmentId}::integer IS NULL OR d.department_id = {criteria.DepartmentId})
ORDER BY d.record_date, d.document_number")
    End Function

    ''' <summary>
    ''' Runs the full document query and keeps only the ids, so the ids come out in the same
    ''' record-date and number order.
    ''' </summary>
    Public Function GetFeeAndReceptionReportDocumentIds(criteria As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem)) As List(Of Integer)
        Return GetFeeAndReceptionReportDocuments(criteria).Select(Function(d) d.DocumentId).ToList()
    End Function

    ''' <summary>
    ''' Passes the criteria straight to PartyProcessor on the same connection string, so this report
    ''' reads parties exactly as that processor defines them.
    ''' </summary>
    Public Function GetFeeAndReceptionReportParties(criteria As PartyCriteria) As List(Of Party)
        Return New PartyProcessor(ConnectionString).GetPartiesByDocumentId(criteria)
    End Function

    ''' <summary>
    ''' Groups the links between the given documents and their instruments by instrument name. Each
    ''' document_instruments row is counted once. A document linked twice to instruments of the same
    ''' name therefore adds 2 to document_count and adds its pages twice. An empty id list matches
    ''' nothing, so the result is empty.
    ''' </summary>
    Public Function GetFeeAndReceptionReportInstrumentSummaries(documentIds As List(Of Integer)) As List(Of FeeAndReceptionReportInstrumentSummary)
        Return _Query(Of FeeAndReceptionReportInstrumentSummary)($"
SELECT i.name AS instrument_name, count(*)::int AS document_count, coalesce(sum(d.number_of_pages), 0)::int AS page_count
FROM document_instruments di JOIN instruments i USING (instrument_id) JOIN documents d USING (document_id)
WHERE di.document_id = ANY({documentIds.ToArray()}) GROUP BY i.name ORDER BY i.name")
    End Function
#End Region
#Region " Index "
    ''' <summary>
    ''' Finds one row per party on a document recorded in the range, ordered by upper-cased last
    ''' name, first name, then record date. A PartyType of Nothing is cast to a null Integer?, which
    ''' turns off the party-type filter.
    ''' </summary>
    Public Function GetIndexReportData(criteria As IndexReportCriteria) As IndexReportData
        Dim range = _Range(criteria.StartDate, criteria.EndDate)
        ' The name is "Last, First Middle": concat_ws skips nulls, and nullif turns blank parts
        ' into nulls. For example, last "Smith", first "John" and a null middle give "Smith,
        ' John". A blank last name gives just "John", with no stray comma.
        Return New IndexReportData With {.Items = _Query(Of IndexReportItem)($"
SELECT concat_ws(', ', nullif(trim(p.last_name), ''), nullif(trim(concat_ws(' ', p.first_name, p.middle_name)), '')) AS name, p.party_type,
 d.document_number, d.record_date, (SELECT string_agg(i.name, ', ' ORDER BY di.document_instrument_id) FROM document_instruments di JOIN instruments i USING (instrument_id) WHERE di.document_id = d.document_id) AS instruments
FROM parties p JOIN documents d USING (document_id)
WHERE d.record_date >= {range.Start} AND d.record_date < {range.Until}
 AND ({CType(criteria.PartyType, Integer?)}::integer IS NULL OR p.party_type = {CType(criteria.PartyType, Integer?)}) AND p.last_name ILIKE {If(criteria.Name, "").Trim() & "%"}
ORDER BY upper(p.last_name), upper(p.first_name), d.record_date")}
    End Function
#End Region
#Region " Receipts And Adjustments "
    Public Function GetReceiptReportData(receiptId As Integer) As ReceiptDesignerDataItem
        ' The SingleOrDefault call returns Nothing when no receipt has that id. The user shown is
        ' the full name when there is one, otherwise the user name.
        Dim receipt = _Query(Of ReceiptDesignerDataItem)($"
SELECT r.receipt_id, r.receipt_number, r.receipt_date, c.name AS customer_name, coalesce(u.full_name, u.user_name) AS user_name, r.total
FROM receipts r LEFT JOIN customers c USING (customer_id) LEFT JOIN users u USING (user_id) WHERE r.receipt_id = {receiptId}").SingleOrDefault()
        ' Line items are read only when the header was found, in receipt_item_id order. Because of
        ' the LEFT JOIN, an item with no document keeps a null document number.
        If receipt IsNot Nothing Then receipt.Items = _Query(Of ReceiptDesignerLineItem)($"
SELECT ri.description, d.document_number, ri.amount FROM receipt_items ri LEFT JOIN documents d USING (document_id) WHERE ri.receipt_id = {receiptId} ORDER BY ri.receipt_item_id")
        Return receipt
    End Function

    Public Function GetReceiptReportDataByReceiptNumber(receiptNumber As String) As ReceiptDesignerDataItem
        ' Resolves the number to an id through ReceiptProcessor, then builds the same receipt data
        ' as the id overload.
        Return GetReceiptReportData(New ReceiptProcessor(ConnectionString).GetIdByNumber(receiptNumber))
    End Function

    Public Function GetReceiptAdjustmentReportItems(criteria As AdjustmentReportCriteria) As List(Of AdjustmentReportItem)
        ' Passing Nothing for the transaction ids turns off the id filter, so only the criteria's
        ' dates and user select the adjustments.
        Return _Adjustments(criteria, Nothing)
    End Function

    ''' <summary>By account; affectsCash Nothing takes all.</summary>
    Public Function GetReceiptAdjustmentSummaryItems(adjustmentTransactionIds As List(Of String), affectsCash As Boolean?) As List(Of AdjustmentSummaryItem)
        ' An empty id list still becomes a non-null array, so the "ANY" test matches nothing and
        ' the result is empty. The rows are filtered on affects_cash, then grouped by account
        ' name. Each group gives the summed amount and its row count. For example, amounts of 10
        ' and 15 on one account give Amount 25 and AdjustmentCount 2.
        Return _Adjustments(New AdjustmentReportCriteria, adjustmentTransactionIds.ToArray()).Where(Function(a) affectsCash Is Nothing OrElse a.AffectsCash = affectsCash.Value).
            GroupBy(Function(a) a.AccountName).OrderBy(Function(g) g.Key).
            Select(Function(g) New AdjustmentSummaryItem With {.AccountName = g.Key, .Amount = g.Sum(Function(a) a.Amount), .AdjustmentCount = g.Count()}).ToList()
    End Function

    ''' <summary>Revenue postings by account, with the pages and instruments of the documents whose fees went to it.</summary>
    Public Function GetRevenueSummaryReportData(criteria As RevenueSummaryReportCriteria(Of RevenueSummaryReportItem)) As List(Of RevenueSummaryReportItem)
        ' The posts step takes the unvoided revenue transactions in the range. The docs step pairs
        ' each fee-item account with the documents on any receipt that had such a posting;
        ' DISTINCT means a document is counted once per account.
        Dim range = _Range(criteria.StartDate, criteria.EndDate)
        ' Amount is the per-account sum of the postings; only accounts whose account_type is 1 are
        ' kept. When a Show flag is False, the CASE has no ELSE branch, so that column comes back
        ' null rather than 0.
        Return _Query(Of RevenueSummaryReportItem)($"
WITH posts AS (SELECT account_id, amount, receipt_id FROM receipt_transactions WHERE transaction_type = 2 /* revenue */ AND NOT is_void AND transaction_date >= {range.Start} AND transaction_date < {range.Until}),
 docs AS (SELECT DISTINCT fi.account_id, ri.document_id FROM receipt_item_fees f JOIN receipt_items ri USING (receipt_item_id) JOIN fee_items fi USING (fee_item_id) WHERE ri.receipt_id IN (SELECT receipt_id FROM posts))
SELECT a.account_id, a.name AS account_name, p.amount,
 CASE WHEN {criteria.ShowNumberOfPages} THEN (SELECT coalesce(sum(d.number_of_pages), 0)::int FROM docs JOIN documents d USING (document_id) WHERE docs.account_id = a.account_id) END AS number_of_pages,
 CASE WHEN {criteria.ShowNumberOfInstruments} THEN (SELECT count(*)::int FROM docs JOIN document_instruments USING (document_id) WHERE docs.account_id = a.account_id) END AS number_of_instruments
FROM (SELECT account_id, sum(amount) AS amount FROM posts GROUP BY account_id) p JOIN accounts a USING (account_id) WHERE a.account_type = 1 /* revenue */ ORDER BY a.name")
    End Function
#End Region
#Region " Report Definitions "
    ''' <summary>
    ''' Lists only top-level definitions (those without a parent) of the given type, sorted by name.
    ''' The definition id is the combo value.
    ''' </summary>
    Public Function GetReportDefinitionComboBoxItemsByReportType(reportType As ReportTypes) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return context.ReportDefinitions.Where(Function(r) r.ReportType = reportType AndAlso r.ParentReportDefinitionId Is Nothing).OrderBy(Function(r) r.Name).
                Select(Function(r) New StandardComboBoxItem With {.Value = r.ReportDefinitionId, .Display = r.Name}).ToList()
        End Using
    End Function

    Public Function GetReportLayoutData(reportDefinitionId As Integer) As String
        ' _ReportDefinition throws ArgumentException for an unknown id, so this never returns a
        ' default for a missing definition. The same holds for the next two methods.
        Return _ReportDefinition(reportDefinitionId).LayoutData
    End Function

    Public Function GetReportName(reportDefinitionId As Integer) As String
        Return _ReportDefinition(reportDefinitionId).Name
    End Function

    Public Function GetReportTypeForReportDefinition(reportDefinitionId As Integer) As ReportTypes
        Return _ReportDefinition(reportDefinitionId).ReportType
    End Function

    ''' <summary>Only sub-definitions go; top-level ones stay.</summary>
    Public Sub RemoveSubdefinitionRecordsForReport(subDefinitionIdsToRemove As List(Of Integer))
        Using context = CreateContext()
            ' ExecuteDelete runs one DELETE straight away, without loading or tracking rows. Ids
            ' that belong to top-level definitions, or to no definition, are ignored. An empty
            ' list deletes nothing.
            context.ReportDefinitions.Where(Function(r) subDefinitionIdsToRemove.Contains(r.ReportDefinitionId) AndAlso r.ParentReportDefinitionId IsNot Nothing).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Business Registrations And Pistol Licences "
    Public Function GetBusinessRegistrationReportItem(businessRegistrationId As Integer) As BusinessRegistrationReportItem
        ' Wraps the single id in a list and reuses the list query; SingleOrDefault gives Nothing
        ' when no registration has that id.
        Return GetBusinessRegistrationRenewalReportData({businessRegistrationId}.ToList()).SingleOrDefault()
    End Function

    Public Function GetBusinessRegistrationRenewalReportData(businessRegistrationIds As List(Of Integer)) As List(Of BusinessRegistrationReportItem)
        Using context = CreateContext()
            ' Rows are returned in business-name order. Ids that are not found are simply absent
            ' from the result.
            Return context.BusinessRegistrations.Where(Function(b) businessRegistrationIds.Contains(b.BusinessRegistrationId)).OrderBy(Function(b) b.BusinessName).ToList()
        End Using
    End Function

    Public Function GetCPLRenewalReportItem(cplId As Integer) As CPLRenewalReportItem
        ' Same single-id pattern as the business registration item: Nothing when the licence is
        ' not found.
        Return GetCPLRenewalReportData({cplId}.ToList()).SingleOrDefault()
    End Function

    Public Function GetCPLRenewalReportData(cplIds As List(Of Integer)) As List(Of CPLRenewalReportItem)
        Using context = CreateContext()
            ' Ordered by last name and then first name. Ids that are not found are skipped.
            Return context.ConcealedPistolLicenses.Where(Function(c) cplIds.Contains(c.CplId)).OrderBy(Function(c) c.LastName).ThenBy(Function(c) c.FirstName).ToList()
        End Using
    End Function
#End Region
#Region " Birth And Death Records "
    Public Function GetBirthDeathRecords(criteria As BirthDeathRecordsReportCriteria) As List(Of BirthDeathRecordsData)
        ' A RecordType of Nothing becomes 0, which means any type. The last name is trimmed and
        ' upper-cased for a case-insensitive prefix match, and an empty name matches every record.
        Dim range = _Range(criteria.StartDate, criteria.EndDate), recordType As Integer = If(criteria.RecordType, 0), lastName As String = If(criteria.LastName, "").Trim().ToUpper()
        Using context = CreateContext()
            ' In SQL, a record with a null event date fails the range comparison and is left out.
            Return context.BirthDeathRecords.Where(Function(r) (recordType = 0 OrElse CInt(r.RecordType) = recordType) AndAlso r.LastName.ToUpper().StartsWith(lastName) AndAlso
                r.EventDate.Value >= range.Start AndAlso r.EventDate.Value < range.Until).OrderBy(Function(r) r.LastName).ThenBy(Function(r) r.FirstName).ToList()
        End Using
    End Function

    Public Function GetDeathAbstract(documentNumber As String) As AbstractOfDeath
        Using context = CreateContext()
            ' Returns Nothing when no death record has that number; when several do, it takes the
            ' first. The decedent name is "First Last", trimmed so a missing first name leaves no
            ' leading space. The marital status name is looked up by id and is null when no type
            ' matches.
            Return (From r In context.BirthDeathRecords
                    Where r.RecordType = BirthDeathRecordTypes.Death AndAlso r.DocumentNumber = documentNumber
                    Select New AbstractOfDeath With {.DocumentNumber = r.DocumentNumber, .DecedentName = (r.FirstName & " " & r.LastName).Trim(), .DateOfDeath = r.EventDate,
                        .PlaceOfDeath = r.Place, .Age = r.Age, .Sex = r.Sex, .SpouseName = r.SpouseName, .CauseOfDeath = r.Cause,
                        .MaritalStatus = context.MaritalStatusTypes.Where(Function(m) m.MaritalStatusTypeId = r.MaritalStatusTypeId).Select(Function(m) m.Name).FirstOrDefault()}).FirstOrDefault()
        End Using
    End Function

    Public Function DeathNumberExists(documentNumber As String) As Boolean
        ' Builds the whole abstract just to test for its existence; any death record with that
        ' number makes this True.
        Return GetDeathAbstract(documentNumber) IsNot Nothing
    End Function
#End Region
#Region " Auto-Index Audit "
    Public Function GetAutoIndexDocumentsByRange(criteria As AutoIndexAuditReportCriteria) As List(Of AutoIndexDocument)
        Dim range = _Range(criteria.StartDate, criteria.EndDate)
        ' The inner join drops documents that have no legals. count(*) counts every legal, while
        ' count(auto_index_item_id) skips nulls. For example, 3 legals of which 1 has an item give
        ' counts of 3 and 1. The HAVING clause keeps only documents with at least one auto-indexed
        ' legal.
        Return _Query(Of AutoIndexDocument)($"
SELECT d.document_id, d.document_number, d.record_date, count(*)::int AS legal_count, count(l.auto_index_item_id)::int AS auto_indexed_legal_count
FROM documents d JOIN legals l USING (document_id) WHERE d.record_date >= {range.Start} AND d.record_date < {range.Until}
GROUP BY d.document_id HAVING count(l.auto_index_item_id) > 0 ORDER BY d.record_date, d.document_number")
    End Function

    ''' <summary>Per legal in order, its auto-index item (Nothing when keyed by hand).</summary>
    Public Function GetAutoIndexedLegalItemIds(documentId As Long) As List(Of Integer?)
        ' The alias names the single column that the scalar query reads. Rows come back in
        ' sort_order, with legal_id breaking ties.
        Return _Query(Of Integer?)($"SELECT auto_index_item_id AS value FROM legals WHERE document_id = {documentId} ORDER BY sort_order, legal_id")
    End Function

    Public Function GetRecordedDocumentCount(criteria As AutoIndexAuditReportCriteria) As Integer
        Dim range = _Range(criteria.StartDate, criteria.EndDate)
        ' count(*) always yields exactly one row, so Single cannot fail on an empty result.
        Return _Query(Of Integer)($"SELECT count(*)::int AS value FROM documents WHERE record_date >= {range.Start} AND record_date < {range.Until}").Single()
    End Function
#End Region
#Region " Private Methods "
    ''' <summary>An adjustment is a receipt of its own: an item per revenue posting not void; it moved cash when it took a payment.</summary>
    Private Function _Adjustments(criteria As AdjustmentReportCriteria, transactionIds As String()) As List(Of AdjustmentReportItem)
        Dim range = _Range(criteria.StartDate, criteria.EndDate)
        ' Only unvoided revenue postings on receipts of type 2 are kept, one row per posting. The
        ' inner join to the original receipt drops adjustments that have no original; the shown
        ' receipt number is the original's. The LEFT JOINs keep postings that have no account or
        ' reason, with null names. affects_cash is true when the adjustment receipt also carries
        ' an unvoided payment. Ids are compared as text, and a Nothing array turns the id filter
        ' off.
        Return _Query(Of AdjustmentReportItem)($"
SELECT t.receipt_transaction_id::text AS adjustment_transaction_id, o.receipt_number, a.name AS account_name, t.amount, r.receipt_date AS adjustment_date, k.name AS reason,
 EXISTS (SELECT 1 FROM receipt_transactions p WHERE p.receipt_id = r.receipt_id AND p.transaction_type = 1 /* payment */ AND NOT p.is_void) AS affects_cash
FROM receipt_transactions t JOIN receipts r USING (receipt_id) JOIN receipts o ON o.receipt_id = r.original_receipt_id LEFT JOIN accounts a USING (account_id)
 LEFT JOIN receipt_adjustment_types k ON k.receipt_adjustment_type_id = r.receipt_adjustment_type_id
WHERE t.transaction_type = 2 AND NOT t.is_void AND r.receipt_type = 2 /* adjustment */ AND r.receipt_date >= {range.Start} AND r.receipt_date < {range.Until}
 AND ({criteria.UserId}::integer IS NULL OR r.user_id = {criteria.UserId}) AND ({transactionIds}::text[] IS NULL OR t.receipt_transaction_id::text = ANY({transactionIds}::text[]))
ORDER BY r.receipt_date, t.receipt_transaction_id")
    End Function

    ''' <summary>
    ''' SqlQuery with a FormattableString sends each interpolated value as a DbParameter rather than
    ''' splicing it into the text. A fresh context is used for each call, and ToList reads every row
    ''' before that context is disposed.
    ''' </summary>
    Private Function _Query(Of T)(sql As FormattableString) As List(Of T)
        Using context = CreateContext()
            Return context.Database.SqlQuery(Of T)(sql).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Start drops the time of day, and Until is the day after the end date, for use with "&lt;
    ''' Until". For example, a start at 14:20 on day 5 and an end on day 7 give day 5 at 00:00 up to
    ''' day 8 at 00:00. Missing ends fall back to Date.MinValue and Date.MaxValue. An end date on
    ''' Date.MaxValue's own day overflows in AddDays(1) and throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Shared Function _Range(startDate As Date?, endDate As Date?) As (Start As Date, Until As Date)
        Return (If(startDate?.Date, Date.MinValue), If(endDate?.Date.AddDays(1), Date.MaxValue))
    End Function

    Private Function _ReportDefinition(reportDefinitionId As Integer) As ReportDefinitionRow
        Using context = CreateContext()
            ' Find looks the row up by primary key. A missing row raises ArgumentException, naming
            ' the parameter, instead of returning Nothing.
            Dim definition = context.ReportDefinitions.Find(reportDefinitionId)
            If definition Is Nothing Then Throw New ArgumentException($"No report definition has id {reportDefinitionId}.", NameOf(reportDefinitionId))
            Return definition
        End Using
    End Function
#End Region
End Class
