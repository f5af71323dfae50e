Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.Reports.Criteria
Imports DocuProCommon.Reports.POCO
Imports DocuProCommon.ReportCriteriaForms.InitializationInfo
Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class ReportsServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As ReportsService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New ReportsService(db.ConnectionString)
        Using context = db.CreateContext()
            If context.ReportDefinitions.Any() Then Return
            ' What the other areas would have stored; document 3 is recorded in April, 4 not yet.
            context.Database.ExecuteSql($"
INSERT INTO customers (customer_id, name) VALUES (1, 'Acme');
INSERT INTO departments (department_id, name) VALUES (1, 'Recording'), (2, 'Vitals');
INSERT INTO user_departments (user_id, department_id) VALUES (1, 1);
INSERT INTO book_types (name) VALUES ('Deeds'), ('Liens');
INSERT INTO instruments (instrument_id, name) VALUES (1, 'Deed'), (2, 'Mortgage');
INSERT INTO instrument_groups (name) VALUES ('Conveyances');
INSERT INTO classes (name) VALUES ('Real Estate');
INSERT INTO documents (document_id, document_number, recorded_date, book_type_id, number_of_pages, department_id, customer_id) VALUES
 (1, 'R-1', '2026-03-02 10:00', 1, 3, 1, 1), (2, 'R-2', '2026-03-31 16:00', 2, 2, 1, 1), (3, 'R-3', '2026-04-10', 1, 1, 2, NULL), (4, 'P-4', NULL, 1, 1, 1, 1);
INSERT INTO document_instruments (document_id, instrument_id) VALUES (1, 1), (1, 2), (2, 2), (3, 1);
INSERT INTO parties (document_id, party_type, last_name, first_name, middle_name, is_primary, address) VALUES
 (1, 1, 'Smith', 'John', 'A', true, '1 Main St'), (1, 1, 'Smith', 'Jane', NULL, false, NULL), (1, 2, 'Elm Bank', NULL, NULL, true, NULL),
 (2, 1, 'Doe', 'Jane', NULL, true, NULL), (3, 1, 'Adams', 'Al', NULL, true, NULL);
INSERT INTO legals (document_id, sort_order, auto_index_item_id) VALUES (1, 1, 77), (1, 2, NULL), (2, 1, NULL);
INSERT INTO related_documents (document_id, related_to_document_id) VALUES (2, 1);
INSERT INTO accounts (account_id, name, is_revenue) VALUES (1, 'Recording', true), (2, 'Deed Tax', true), (3, 'Escrow', false);
INSERT INTO receipts (receipt_id, receipt_number, receipt_date, user_id, customer_id) VALUES (1, '26-1', '2026-03-02 10:05', 1, 1);
INSERT INTO receipt_items (receipt_id, document_id, account_id, amount) VALUES (1, 1, 1, 30), (1, 1, 2, 100), (1, 2, 1, 20), (1, NULL, 3, 5);
INSERT INTO adjustments (adjustment_transaction_id, receipt_id, account_id, amount, adjustment_date, user_id, affects_cash, reason) VALUES
 ('T1', 1, 1, -10, '2026-03-05', 1, true, 'Over'), ('T1', 1, 2, -5, '2026-03-05', 1, false, 'Tax'), ('T2', 1, 1, 2, '2026-04-01', 1, true, 'Short');
INSERT INTO report_definitions (report_definition_id, name, report_type, layout_data, parent_report_definition_id) VALUES
 (1, 'Standard', 1, '<l/>', NULL), (2, 'Legals', 1, '<sub/>', 1), (3, 'Receipt', 2, '<r/>', NULL), (4, 'Annual', 1, '<a/>', NULL);
INSERT INTO business_registrations (business_name, document_id) VALUES ('Elm Bakery', 3), ('Acorn Cafe', NULL);
INSERT INTO concealed_pistol_licenses (license_number, last_name) VALUES ('CPL-1', 'Young'), ('CPL-2', 'Adams');
INSERT INTO birth_death_records (record_type, document_number, last_name, first_name, event_date, marital_status_type_id) VALUES
 (2, 'D-1', 'Brown', 'Tom', '2026-02-01', 3), (1, 'B-1', 'Green', 'Amy', '2026-02-10', NULL);
INSERT INTO users (user_name, full_name, track_prints) VALUES ('clerk', 'Carl Clerk', true);")
        End Using
    End Sub

    Private Shared Function _March() As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem)
        Return New FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem) With {.StartDate = #3/1/2026#, .EndDate = #3/31/2026#}
    End Function

    <Fact>
    Public Sub FeeAndReception_DataIdsAndSummaries()
        Dim criteria = _March()
        criteria.ShowAccountBreakdown = True : criteria.ShowAddresses = True : criteria.OnlyPrimary = True : criteria.ShowLegals = True : criteria.ShowRelatedDocuments = True
        Dim data = _service.GetFeeAndReceptionReportData(criteria)
        Assert.Equal({"R-1:Deed, Mortgage:130.00", "R-2:Mortgage:20.00"}, data.Documents.Select(Function(d) $"{d.DocumentNumber}:{d.Instruments}:{d.Fees}"))
        Assert.Equal({"1:Deed Tax:100.00", "1:Recording:30.00", "2:Recording:20.00"}, data.RevenueAccountsBreakdown.Select(Function(b) $"{b.DocumentId}:{b.AccountName}:{b.Amount}"))
        Assert.Equal({"John A Smith:1 Main St", "Jane Doe:"}, data.PrimaryGrantors.Select(Function(p) $"{p.Name}:{p.Address}"))
        Assert.Equal(3, data.Legals.Count)
        Assert.Equal("R-1", data.RelatedToDocuments.Single().RelatedDocumentNumber)
        Assert.Equal(2, data.RelatedFromDocuments.Single().RelatedDocumentId)
        criteria.BookTypeId = 2 : criteria.ShowAllParties = True : criteria.ShowAddresses = False : criteria.TransposeFirstAndLastName = True : criteria.OnlyPrimary = False
        Assert.Equal({2}, _service.GetFeeAndReceptionReportDocumentIds(criteria))
        Assert.Equal("Doe, Jane", _service.GetFeeAndReceptionReportData(criteria).Grantors.Single().Name)
        Assert.Equal({"Deed:1:3", "Mortgage:2:5"}, _service.GetFeeAndReceptionReportInstrumentSummaries({1, 2}.ToList()).Select(Function(s) $"{s.InstrumentName}:{s.DocumentCount}:{s.PageCount}"))
    End Sub

    <Fact>
    Public Sub FeeAndReception_FormInitialization()
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        utilities.SetOption(New OptionCriteria With {.OptionKey = "book_label", .OptionValue = "Liber"})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "use_str", .OptionValue = "1"})
        Dim info = CType(_service.GetFeeAndReceptionReportFormInitializationInfo(1, "srv", "db"), FeeAndReceptionReportFormInitializationInfo)
        Assert.Equal("Liber Page", $"{info.BookLabel} {info.PageLabel}")
        Assert.True(info.AuthorizedToViewRestrictedDocuments)
        Assert.False(info.IsLicensedForExtendedFieldsModule)
        Assert.Equal({"Deeds", "Liens", "Real Estate", "Acme", "Recording", "Conveyances"},
                     info.BookTypes.Concat(info.Classes).Concat(info.Customers).Concat(info.Departments).Concat(info.InstrumentTypes).Select(Function(i) i.Display))
        Assert.True(info.LegalsSubreportInitializationInfo.UseSectionTownshipRange)
    End Sub

    <Fact>
    Public Sub IndexReport_AndTractIndexScreen()
        Dim items = _service.GetIndexReportData(New IndexReportCriteria With {.StartDate = #3/1/2026#, .EndDate = #3/31/2026#, .PartyType = PartyTypes.Grantor}).Items
        Assert.Equal({"Doe, Jane", "Smith, Jane", "Smith, John A"}, items.Select(Function(i) i.Name))
        Assert.Equal("Deed, Mortgage", items.Last().Instruments)
        Assert.Equal("Adams, Al", _service.GetIndexReportData(New IndexReportCriteria With {.Name = "ad"}).Items.Single().Name)
        Assert.Equal("Vol/Cert", _service.GetTractIndexReportInitializationInfo().VolCertLabelText)
    End Sub

    <Fact>
    Public Sub ReceiptReport_ByIdAndNumber()
        Dim receipt = _service.GetReceiptReportData(1)
        Assert.Equal("26-1 Acme Administrator 155.00", $"{receipt.ReceiptNumber} {receipt.CustomerName} {receipt.UserName} {receipt.Total}")
        Assert.Equal(4, _service.GetReceiptReportDataByReceiptNumber("26-1").Items.Count)
        Assert.Null(_service.GetReceiptReportDataByReceiptNumber("nope"))
    End Sub

    <Fact>
    Public Sub Adjustments_ItemsAndSummaries()
        Assert.Equal({"Over", "Tax"}, _service.GetReceiptAdjustmentReportItems(New AdjustmentReportCriteria With {.EndDate = #3/31/2026#}).Select(Function(i) i.Reason).Order())
        Assert.Equal({"Deed Tax:-5.00:1", "Recording:-8.00:2"}, _service.GetReceiptAdjustmentSummaryItems({"T1", "T2"}.ToList(), Nothing).Select(Function(s) $"{s.AccountName}:{s.Amount}:{s.AdjustmentCount}"))
        Assert.Equal("Recording", _service.GetReceiptAdjustmentSummaryItems({"T1"}.ToList(), True).Single().AccountName)
    End Sub

    <Fact>
    Public Sub RevenueSummary_CountsAsTheOptionsSay()
        Dim criteria As New RevenueSummaryReportCriteria(Of RevenueSummaryReportItem) With {.StartDate = #3/1/2026#, .EndDate = #3/2/2026#, .ShowNumberOfPages = True}
        Dim items = _service.GetRevenueSummaryReportData(criteria)
        Assert.Equal({"Deed Tax:100.00:", "Recording:50.00:"}, items.Select(Function(i) $"{i.AccountName}:{i.Amount}:{i.NumberOfPages}"))
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        utilities.SetOption(New OptionCriteria With {.OptionKey = "rpt_rev_summary_show_page_count", .OptionValue = "1"})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "rpt_rev_summary_show_instrument_count", .OptionValue = "1"})
        Dim recording = _service.GetRevenueSummaryReportData(criteria).Last()
        Assert.Equal("5 3", $"{recording.NumberOfPages} {recording.NumberOfInstruments}")
    End Sub

    <Fact>
    Public Sub ReportDefinitions_ReadAndRemoveSubdefinitions()
        Assert.Equal({"Annual", "Standard"}, _service.GetReportDefinitionComboBoxItemsByReportType(ReportTypes.FeeAndReception).Select(Function(i) i.Display))
        Assert.Equal("<sub/> Receipt", $"{_service.GetReportLayoutData(2)} {_service.GetReportName(3)}")
        Assert.Equal(ReportTypes.Receipt, _service.GetReportTypeForReportDefinition(3))
        _service.RemoveSubdefinitionRecordsForReport({1, 2}.ToList())
        Assert.Throws(Of ArgumentException)(Sub() _service.GetReportName(2))
        Assert.Equal("Standard", _service.GetReportName(1))
    End Sub

    <Fact>
    Public Sub BusinessRegistrationsAndPistolLicences()
        Assert.Equal("Elm Bakery", _service.GetBusinessRegistrationReportItem(1).BusinessName)
        Assert.Equal(2, _service.GetBusinessRegistrationRenewalReportData({1, 2}.ToList()).First().BusinessRegistrationId)
        Assert.Equal("CPL-1", _service.GetCPLRenewalReportItem(1).LicenseNumber)
        Assert.Equal({"Adams", "Young"}, _service.GetCPLRenewalReportData({1, 2, 3}.ToList()).Select(Function(c) c.LastName))
    End Sub

    <Fact>
    Public Sub BirthAndDeathRecords()
        Assert.Equal(2, _service.GetBirthDeathRecords(New BirthDeathRecordsReportCriteria).Count)
        Assert.Equal("B-1", _service.GetBirthDeathRecords(New BirthDeathRecordsReportCriteria With {.RecordType = BirthDeathRecordTypes.Birth}).Single().DocumentNumber)
        Assert.Equal("D-1", _service.GetBirthDeathRecords(New BirthDeathRecordsReportCriteria With {.LastName = "br", .EndDate = #2/1/2026#}).Single().DocumentNumber)
        Dim abstract = _service.GetDeathAbstract("D-1")
        Assert.Equal("Tom Brown Widowed", $"{abstract.DecedentName} {abstract.MaritalStatus}")
        Assert.True(_service.DeathNumberExists("D-1"))
        Assert.False(_service.DeathNumberExists("B-1"))
    End Sub

    <Fact>
    Public Sub AutoIndexAudit()
        Dim criteria As New AutoIndexAuditReportCriteria With {.StartDate = #3/1/2026#, .EndDate = #4/30/2026#}
        Dim document = _service.GetAutoIndexDocumentsByRange(criteria).Single()
        Assert.Equal("R-1:2:1", $"{document.DocumentNumber}:{document.LegalCount}:{document.AutoIndexedLegalCount}")
        Assert.Equal({CType(77, Integer?), Nothing}, _service.GetAutoIndexedLegalItemIds(1))
        Assert.Equal(3, _service.GetRecordedDocumentCount(criteria))
    End Sub

    <Fact>
    Public Sub UserPrintsScreen()
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "rep_state_usrprnt", .OptionValue = "grid=1", .UserId = 1})
        Dim info = _service.GetUserPrintsCriteriaFormInitializationInfo(1)
        Assert.Equal({"All Users", "Carl Clerk"}, info.UserFilters.Select(Function(u) u.Display))
        Assert.Equal("grid=1", info.FormState)
    End Sub
End Class
