Imports System.Configuration
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.Reports.Criteria
Imports DocuProCommon.Reports.POCO
Imports Microsoft.EntityFrameworkCore
Imports Xunit

''' <summary>
''' Putting the class in the "Program config" collection makes xUnit run it one at a time with any
''' other class in that collection. This matters because one test here rewrites and saves the
''' program's configuration file.
''' </summary>
<Collection("Program config")>
Public Class ReportsServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    ''' <summary>
    ''' IClassFixture gives every test in this class the same DatabaseFixture instance, so rows that
    ''' one test writes stay visible to the tests that run after it.
    ''' </summary>
    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As ReportsService

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor runs before every test. Only
    ''' the first run seeds the data. The seed's literal ids (department 1, document 1, instrument
    ''' 2, receipt 1) assume each table's identity starts at 1 and that user 1 already exists.
    ''' </summary>
    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New ReportsService(db.ConnectionString)
        Using context = db.CreateContext()
            ' A report definition row means an earlier test's constructor already seeded, so this
            ' returns before any data is inserted twice.
            If context.ReportDefinitions.Any() Then Return
            ' R-3 is recorded in April, P-4 not yet.
            context.Database.ExecuteSql($"
INSERT INTO customers (name) VALUES ('Acme');
INSERT INTO instruments (name) VALUES ('Deed'), ('Mortgage');
INSERT INTO documents (document_number, record_date, department_id, number_of_pages) VALUES
 ('R-1', '2026-03-02 10:00', 1, 3), ('R-2', '2026-03-31 16:00', 2, 2), ('R-3', '2026-04-10', 1, 1), ('P-4', NULL, 1, 1);
INSERT INTO document_classes (document_id, name) VALUES (1, 'Real Estate');
INSERT INTO document_instruments (document_id, instrument_id) VALUES (1, 1), (1, 2), (2, 2), (3, 1);
INSERT INTO parties (document_id, party_type, last_name, first_name, middle_name, is_primary, address) VALUES
 (1, 1, 'Smith', 'John', 'A', true, '1 Main St'), (2, 1, 'Doe', 'Jane', NULL, true, NULL);
INSERT INTO legals (document_id, sort_order, auto_index_item_id) VALUES (1, 1, 77), (1, 2, NULL), (2, 1, NULL);
INSERT INTO related_documents (document_id, related_id) VALUES (2, 1);
INSERT INTO accounts (name, account_type) VALUES ('Recording', 1), ('Deed Tax', 1), ('Escrow', 2);
INSERT INTO fee_structures (name) VALUES ('Deed'), ('Mortgage');
INSERT INTO fee_items (fee_structure_id, formula, account_id) VALUES (1, '30', 1), (1, '100', 2), (1, '5', 3), (2, '20', 1);
INSERT INTO cash_drawers (name) VALUES ('Main');
INSERT INTO receipt_adjustment_types (name, account_id) VALUES ('Over', 1), ('Tax', 2);
INSERT INTO report_definitions (name, report_type, layout_data, parent_report_definition_id) VALUES
 ('Standard', 1, '<l/>', NULL), ('Page 2', 1, '<sub/>', 1), ('Notice', 2, '<r/>', NULL);
INSERT INTO business_registrations (business_name, document_id) VALUES ('Elm Bakery', 3), ('Acorn Cafe', NULL);
INSERT INTO concealed_pistol_licenses (license_number, last_name) VALUES ('C-1', 'Young'), ('C-2', 'Adams');
INSERT INTO birth_death_records (record_type, document_number, last_name, first_name, event_date, marital_status_type_id) VALUES
 (2, 'D-1', 'Brown', 'Tom', '2026-02-01', 3), (1, 'B-1', 'Green', 'Amy', '2026-02-10', NULL);
INSERT INTO users (user_name, full_name, track_prints) VALUES ('clerk', 'Carl Clerk', true);")
            ' Receipt 26-1: R-1 pays 130 to revenue, 5 to escrow; R-2 pays 20. Adjustment Tax moves no cash.
            Dim receipts As New ReceiptService(db.ConnectionString)
            ' Each item pairs document n with fee structure n. Document 1 is billed 30 + 100 + 5 =
            ' 135 and document 2 is billed 20, so the receipt total is 155. It becomes receipt id
            ' 1, which every adjustment and report test below refers to.
            receipts.UpdateReceipt(New ReceiptEntity With {.ReceiptNumber = "26-1", .ReceiptDate = #3/2/2026 10:05#, .UserId = 1, .CustomerId = 1,
                .Items = {1, 2}.Select(Function(n) New ReceiptItemEntity With {.DocumentId = n, .FeeStructureId = n}).ToList()})
            ' Each tuple is (adjustment type id, amount, date). Type 1 posts to Recording and type
            ' 2 to Deed Tax. Two adjustments fall in March and one falls in April, which lets the
            ' March-only report leave out the +2.
            For Each a In {(1, -10D, #3/5/2026#), (2, -5D, #3/5/2026#), (1, 2D, #4/1/2026#)}
                ' New Integer? makes both branches of If nullable. Writing Nothing there would
                ' infer Integer and store 0 instead of no payment type. The Tax adjustment's
                ' missing payment type is what the report later shows as not affecting cash.
                receipts.SaveReceiptAdjustment(New DocuProCommon.POCO.AdjustmentReceipt With {.OriginalReceiptId = 1, .ReceiptAdjustmentTypeId = a.Item1, .Amount = a.Item2, .ReceiptDate = a.Item3,
                    .PaymentTypeId = If(a.Item1 = 2, New Integer?, 1), .CashDrawerId = 1}, 1, "")
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Joins the projected strings with "|" so that one assertion checks both the contents and the
    ''' order of a whole result list. An empty sequence gives an empty string.
    ''' </summary>
    Private Shared Function _J(Of T)(items As IEnumerable(Of T), text As Func(Of T, String)) As String
        Return String.Join("|", items.Select(text))
    End Function

    ''' <summary>
    ''' With no userId the option is stored office-wide; with a userId it applies to that user only.
    ''' VB needs Call to run a method on a New expression as a statement.
    ''' </summary>
    Private Sub _SetOption(key As String, value As String, Optional userId As Integer? = Nothing)
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = key, .OptionValue = value, .UserId = userId})
    End Sub

    <Fact>
    Public Sub FeeAndReception_DataIdsAndSummaries()
        ' The date range covers March only. R-3 is recorded in April and P-4 has no record date,
        ' so only R-1 and R-2 are reported.
        Dim criteria As New FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem) With {.StartDate = #3/1/2026#, .EndDate = #3/31/2026#,
            .ShowAccountBreakdown = True, .ShowAddresses = True, .OnlyPrimary = True, .ShowRelatedDocuments = True}
        Dim data = _service.GetFeeAndReceptionReportData(criteria)
        ' Fees include escrow, so R-1 shows 30 + 100 + 5 = 135. Instrument names are joined in
        ' name order with ", ".
        Assert.Equal("R-1 Deed, Mortgage 135.00 Acme|R-2 Mortgage 20.00 Acme", _J(data.Documents, Function(d) $"{d.DocumentNumber} {d.Instruments} {d.Fees} {d.CustomerName}"))
        ' Only revenue accounts (account_type 1) appear, so the 5 escrow line is left out. Lines
        ' are ordered by document and then by account name.
        Assert.Equal("1 Deed Tax 100.00|1 Recording 30.00|2 Recording 20.00", _J(data.RevenueAccountsBreakdown, Function(b) $"{b.DocumentId} {b.AccountName} {b.Amount}"))
        ' The name is first, middle and last joined by spaces, and a missing middle name adds no
        ' extra space. A null address renders as empty, which leaves the trailing space.
        Assert.Equal("John A Smith 1 Main St|Jane Doe ", _J(data.PrimaryGrantors, Function(p) $"{p.Name} {p.Address}"))
        ' The single related_documents row (2 → 1) appears from both sides. Document 2 links to
        ' R-1, and document 1 is linked from R-2.
        Assert.Equal("R-1 R-2", $"{data.RelatedToDocuments.Single().RelatedDocumentNumber} {data.RelatedFromDocuments.Single().RelatedDocumentNumber}")
        criteria.DepartmentId = 2
        ' Department 2 holds only R-2 among the March documents.
        Assert.Equal({2}, _service.GetFeeAndReceptionReportDocumentIds(criteria))
        ' Deed is on document 1 only, giving 1 document and 3 pages. Mortgage is on documents 1
        ' and 2, giving 2 documents and 3 + 2 = 5 pages.
        Assert.Equal("Deed 1 3|Mortgage 2 5", _J(_service.GetFeeAndReceptionReportInstrumentSummaries({1, 2}.ToList()), Function(s) $"{s.InstrumentName} {s.DocumentCount} {s.PageCount}"))
        _SetOption("book_label", "Liber")
        Dim info = _service.GetFeeAndReceptionReportFormInitializationInfo(1, "srv", "db")
        ' The book label comes from the office-wide option just set. Classes come from
        ' document_classes.
        Assert.Equal("Liber Real Estate", $"{info.BookLabel} {info.Classes(0).Display}")
    End Sub

    <Fact>
    Public Sub IndexReport_AndTractIndexScreen()
        ' Only the grantor on R-2 matches the name filter "d" in March. The name comes back as
        ' "Last, First".
        Dim data = _service.GetIndexReportData(New IndexReportCriteria With {.StartDate = #3/1/2026#, .EndDate = #3/31/2026#, .Name = "d"})
        Assert.Equal("Doe, Jane", data.Items.Single().Name)
        ' With no option stored, the label falls back to its default text.
        Assert.Equal("Vol/Cert", _service.GetTractIndexReportInitializationInfo().VolCertLabelText)
    End Sub

    <Fact>
    Public Sub ReceiptReport_ByIdAndNumber()
        Dim receipt = _service.GetReceiptReportData(1)
        ' The total stays 155 after the three adjustments, so adjustments do not change the
        ' receipt's own total. The user name shown is that of user 1, whom the fixture supplies.
        Assert.Equal("26-1 Acme Administrator 155.00 2", $"{receipt.ReceiptNumber} {receipt.CustomerName} {receipt.UserName} {receipt.Total} {receipt.Items.Count}")
        Assert.Equal(1, _service.GetReceiptReportDataByReceiptNumber("26-1").ReceiptId)
    End Sub

    <Fact>
    Public Sub Adjustments_ItemsAndSummaries()
        ' Without a StartDate, only the end date limits the list, so the April +2 adjustment is
        ' dropped and the two March ones remain.
        Dim march = _service.GetReceiptAdjustmentReportItems(New AdjustmentReportCriteria With {.EndDate = #3/31/2026#})
        ' Reason is the adjustment type's name. AffectsCash is True for the adjustment saved with
        ' a payment type and False for the Tax one saved without it.
        Assert.Equal("Over 26-1 Recording True|Tax 26-1 Deed Tax False", _J(march, Function(i) $"{i.Reason} {i.ReceiptNumber} {i.AccountName} {i.AffectsCash}"))
        Dim ids = march.Select(Function(i) i.AdjustmentTransactionId).ToList()
        ' Given True, the summary keeps only the Recording line (-10, one adjustment), and the -5
        ' Tax adjustment is not counted.
        Assert.Equal("Recording -10.00 1", _J(_service.GetReceiptAdjustmentSummaryItems(ids, True), Function(s) $"{s.AccountName} {s.Amount} {s.AdjustmentCount}"))
    End Sub

    <Fact>
    Public Sub RevenueSummary_CountsAsTheOptionsSay()
        ' Both options are stored office-wide and stay set for later tests in this class.
        _SetOption("rpt_rev_summary_show_page_count", "1")
        _SetOption("rpt_rev_summary_show_instrument_count", "1")
        Dim items = _service.GetRevenueSummaryReportData(New RevenueSummaryReportCriteria(Of RevenueSummaryReportItem) With {.StartDate = #3/1/2026#, .EndDate = #3/2/2026#})
        ' The range 1–2 March holds only the receipt of 2 March. Deed Tax 100 comes from R-1
        ' alone: 3 pages and 2 instruments. Recording 50 = 30 + 20 with pages 3 + 2 = 5 and
        ' instruments 2 + 1 = 3. Escrow is not listed.
        Assert.Equal("Deed Tax 100.00 3 2|Recording 50.00 5 3", _J(items, Function(i) $"{i.AccountName} {i.Amount} {i.NumberOfPages} {i.NumberOfInstruments}"))
    End Sub

    <Fact>
    Public Sub ReportDefinitions_ReadAndRemoveSubdefinitions()
        ' Seeded report_type 1 matches CPLRenewalForms. Only the top-level "Standard" is offered;
        ' its child "Page 2" is not.
        Assert.Equal("Standard", _service.GetReportDefinitionComboBoxItemsByReportType(ReportTypes.CPLRenewalForms).Single().Display)
        ' Definition 3 was seeded with report_type 2, which reads back as
        ' BusinessRegistrationRenewalForms.
        Assert.Equal("<sub/> Notice BusinessRegistrationRenewalForms", $"{_service.GetReportLayoutData(2)} {_service.GetReportName(3)} {_service.GetReportTypeForReportDefinition(3)}")
        _service.RemoveSubdefinitionRecordsForReport({1, 2}.ToList())
        ' Once definition 2 is removed, looking up its name throws ArgumentException rather than
        ' returning an empty value.
        Assert.Throws(Of ArgumentException)(Sub() _service.GetReportName(2))
    End Sub

    <Fact>
    Public Sub BusinessRegistrationsAndPistolLicences()
        Assert.Equal("Elm Bakery C-1", $"{_service.GetBusinessRegistrationReportItem(1).BusinessName} {_service.GetCPLRenewalReportItem(1).LicenseNumber}")
        ' Both lists come back sorted by name, not by id.
        Assert.Equal("Acorn Cafe|Elm Bakery Adams|Young", _J(_service.GetBusinessRegistrationRenewalReportData({1, 2}.ToList()), Function(b) b.BusinessName) & " " &
            _J(_service.GetCPLRenewalReportData({1, 2}.ToList()), Function(c) c.LastName))
        ' Registration 1 is the one seeded with document_id 3.
        Assert.Equal(1, New BusinessRegistrationService(_db.ConnectionString).GetBusinessRegistrationIdByDocumentId(3))
    End Sub

    <Fact>
    Public Sub BirthAndDeathRecords()
        ' The last name filter "br" matches Brown. The end date equals the death's event date, so
        ' the end date is inclusive.
        Dim death = _service.GetBirthDeathRecords(New BirthDeathRecordsReportCriteria With {.RecordType = BirthDeathRecordTypes.Death, .LastName = "br", .EndDate = #2/1/2026#}).Single()
        Dim deathAbstract = _service.GetDeathAbstract("D-1")
        ' Marital status id 3 reads as "Widowed". B-1 is a birth record, so DeathNumberExists is
        ' False for it.
        Assert.Equal("D-1 Tom Brown Widowed True False", $"{death.DocumentNumber} {deathAbstract.DecedentName} {deathAbstract.MaritalStatus} " &
            $"{_service.DeathNumberExists("D-1")} {_service.DeathNumberExists("B-1")}")
        ' DeathRecordsService has only New(): it reads the connection string that the program's config names,
        ' which the other tests' config leaves out (see the G2G test).
        Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        ' This writes into the existing "DocuPro" entry of the test program's own config file.
        config.ConnectionStrings.ConnectionStrings("DocuPro").ConnectionString = _db.ConnectionString
        config.AppSettings.Settings.Add("ConnectionStringName", "DocuPro")
        config.Save()
        ' ConfigurationManager caches sections, so without these refreshes DeathRecordsService
        ' would still read the values from before the save.
        ConfigurationManager.RefreshSection("connectionStrings")
        ConfigurationManager.RefreshSection("appSettings")
        Try
            ' Index 2 is the third entry of the marital status list.
            Assert.Equal("Widowed", New DeathRecordsService().GetMaritalStatusTypes()(2).Display)
        Finally
            ' Only the app setting is removed again; the connection string written above stays in
            ' the saved file.
            config.AppSettings.Settings.Remove("ConnectionStringName")
            config.Save()
            ConfigurationManager.RefreshSection("appSettings")
        End Try
    End Sub

    <Fact>
    Public Sub AutoIndexAudit()
        Dim criteria As New AutoIndexAuditReportCriteria With {.StartDate = #3/1/2026#, .EndDate = #4/30/2026#}
        ' R-1 has two legals and one of them carries an auto-index item. R-2's only legal has
        ' none, and R-2 is not listed.
        Assert.Equal("R-1 2 1", _J(_service.GetAutoIndexDocumentsByRange(criteria), Function(d) $"{d.DocumentNumber} {d.LegalCount} {d.AutoIndexedLegalCount}"))
        ' Ids come back in legal sort order, and the second legal's missing id stays Nothing.
        ' CType makes the expected array Integer?().
        Assert.Equal({CType(77, Integer?), Nothing}, _service.GetAutoIndexedLegalItemIds(1))
        ' R-1, R-2 and R-3 have record dates inside March–April. P-4 has none, so the count is 3.
        Assert.Equal(3, _service.GetRecordedDocumentCount(criteria))
    End Sub

    <Fact>
    Public Sub UserPrintsScreen()
        ' This option is stored for user 1 only.
        _SetOption("rep_state_usrprnt", "grid=1", 1)
        Dim info = _service.GetUserPrintsCriteriaFormInitializationInfo(1)
        ' The user filter list starts with an "All Users" entry and then lists users who track
        ' prints. FormState is the per-user option value.
        Assert.Equal("All Users|Carl Clerk grid=1", _J(info.UserFilters, Function(u) u.Display) & " " & info.FormState)
    End Sub
End Class
