Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.Reports.Criteria
Imports DocuProCommon.Reports.POCO
Imports DocuProCommon.ReportCriteriaForms.InitializationInfo
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data
Imports Xunit

Public Class ReportsServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As ReportsService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New ReportsService(db.ConnectionString)
        _Seed()
    End Sub

    ''' <summary>What the other areas would have stored: three recorded documents in March and April, one unrecorded.</summary>
    Private Sub _Seed()
        Using context = _db.CreateContext()
            If context.ReportDefinitions.Any() Then Return
            context.Database.ExecuteSql($"
                INSERT INTO customers (customer_id, name) VALUES (1, 'Acme Title');
                INSERT INTO departments (department_id, name) VALUES (1, 'Recording'), (2, 'Vitals');
                INSERT INTO user_departments (user_id, department_id) VALUES (1, 1);
                INSERT INTO book_types (book_type_id, name) VALUES (1, 'Deeds'), (2, 'Mortgages');
                INSERT INTO instruments (instrument_id, name) VALUES (1, 'Warranty Deed'), (2, 'Mortgage');
                INSERT INTO instrument_groups (name) VALUES ('Conveyances');
                INSERT INTO classes (name) VALUES ('Real Estate');
                INSERT INTO documents (document_id, document_number, recorded_date, book_type_id, book, page, number_of_pages, department_id, customer_id) VALUES
                    (1, 'R-1', '2026-03-02 10:00', 1, '10', '5', 3, 1, 1), (2, 'R-2', '2026-03-31 16:00', 2, '10', '8', 2, 1, 1),
                    (3, 'R-3', '2026-04-10 09:00', 1, '11', '1', 1, 2, NULL), (4, 'P-4', NULL, 1, NULL, NULL, 1, 1, 1);
                INSERT INTO document_instruments (document_id, instrument_id) VALUES (1, 1), (1, 2), (2, 2), (3, 1);
                INSERT INTO parties (document_id, party_type, last_name, first_name, middle_name, is_primary, sort_order, address) VALUES
                    (1, 1, 'Smith', 'John', 'A', true, 1, '1 Main St'), (1, 1, 'Smith', 'Jane', NULL, false, 2, NULL),
                    (1, 2, 'Bank of Elm', NULL, NULL, true, 1, '9 Oak Ave'), (2, 1, 'Doe', 'Jane', NULL, true, 1, NULL),
                    (2, 2, 'Bank of Elm', NULL, NULL, true, 1, NULL), (3, 1, 'Adams', 'Al', NULL, true, 1, NULL);
                INSERT INTO legals (document_id, sort_order, lot, block, auto_index_item_id) VALUES
                    (1, 1, '1', '2', 77), (1, 2, '3', '2', NULL), (2, 1, '9', '1', NULL);
                INSERT INTO related_documents (document_id, related_to_document_id) VALUES (2, 1);
                INSERT INTO accounts (account_id, name, is_revenue) VALUES (1, 'Recording Fees', true), (2, 'Deed Tax', true), (3, 'Escrow', false);
                INSERT INTO receipts (receipt_id, receipt_number, receipt_date, user_id, customer_id) VALUES (1, '2026-000001', '2026-03-02 10:05', 1, 1);
                INSERT INTO receipt_items (receipt_id, document_id, account_id, description, amount) VALUES
                    (1, 1, 1, 'Recording', 30.00), (1, 1, 2, 'Deed tax', 100.00), (1, 2, 1, 'Recording', 20.00), (1, NULL, 3, 'Escrow', 5.00);
                INSERT INTO adjustments (adjustment_transaction_id, receipt_id, account_id, amount, adjustment_date, user_id, affects_cash, reason) VALUES
                    ('T1', 1, 1, -10.00, '2026-03-05', 1, true, 'Overcharge'), ('T1', 1, 2, -5.00, '2026-03-05', 1, false, 'Tax fix'),
                    ('T2', 1, 1, 2.00, '2026-04-01', 1, true, 'Short');
                INSERT INTO report_definitions (report_definition_id, name, report_type, layout_data, parent_report_definition_id) VALUES
                    (1, 'Standard', 1, '<layout/>', NULL), (2, 'Standard legals', 1, '<sub/>', 1), (3, 'Receipt', 2, '<r/>', NULL), (4, 'Annual', 1, '<a/>', NULL);
                INSERT INTO business_registrations (business_name, owner_name, document_id, expiration_date) VALUES
                    ('Elm Bakery', 'Ann Lee', 3, '2027-01-01'), ('Acorn Cafe', 'Bo Ray', NULL, '2027-02-01');
                INSERT INTO concealed_pistol_licenses (license_number, first_name, last_name) VALUES ('CPL-1', 'Zed', 'Young'), ('CPL-2', 'Al', 'Adams');
                INSERT INTO birth_death_records (record_type, document_number, last_name, first_name, event_date, place, sex, age, marital_status_type_id, cause) VALUES
                    (2, 'D-100', 'Brown', 'Tom', '2026-02-01', 'Elm City', 'M', 80, 3, 'Natural'),
                    (1, 'B-1', 'Green', 'Amy', '2026-02-10', 'Elm City', 'F', 0, NULL, NULL);
                INSERT INTO users (user_name, full_name, track_prints) VALUES ('clerk', 'Carl Clerk', true);")
        End Using
    End Sub

    Private Shared Function _March() As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem)
        Return New FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem) With {.StartDate = #3/1/2026#, .EndDate = #3/31/2026#}
    End Function

    <Fact>
    Public Sub FeeAndReception_DocumentsWithEverySection()
        Dim criteria = _March()
        criteria.ShowAccountBreakdown = True : criteria.ShowAddresses = True : criteria.ShowLegals = True : criteria.ShowRelatedDocuments = True
        Dim data = _service.GetFeeAndReceptionReportData(criteria)
        Assert.Equal({"R-1", "R-2"}, data.Documents.Select(Function(d) d.DocumentNumber))
        Assert.Equal("Warranty Deed, Mortgage", data.Documents(0).Instruments)
        Assert.Equal(130D, data.Documents(0).Fees)
        Assert.Equal({"1:Deed Tax:100.00", "1:Recording Fees:30.00", "2:Recording Fees:20.00"}, data.RevenueAccountsBreakdown.Select(Function(b) $"{b.DocumentId}:{b.AccountName}:{b.Amount}"))
        Assert.Equal("1 Main St", data.PrimaryGrantors.First(Function(p) p.Name = "John A Smith").Address)
        Assert.Empty(data.Grantors)
        Assert.Equal(3, data.Legals.Count)
        Assert.Equal("R-1", data.RelatedToDocuments.Single().RelatedDocumentNumber)
        Assert.Equal(1, data.RelatedFromDocuments.Single().DocumentId)
        Assert.Equal({1, 2}, _service.GetFeeAndReceptionReportDocumentIds(criteria))
        Assert.Equal({"Mortgage:2:5", "Warranty Deed:1:3"}, _service.GetFeeAndReceptionReportInstrumentSummaries({1, 2}.ToList()).Select(Function(s) $"{s.InstrumentName}:{s.DocumentCount}:{s.PageCount}"))
    End Sub

    <Fact>
    Public Sub FeeAndReception_FiltersAndPartyFlags()
        Dim criteria = _March()
        criteria.BookTypeId = 2
        Assert.Equal({2}, _service.GetFeeAndReceptionReportDocumentIds(criteria))
        criteria = _March()
        criteria.InstrumentId = 1 : criteria.ShowAllParties = True : criteria.TransposeFirstAndLastName = True : criteria.ExcludePrimary = True
        Dim data = _service.GetFeeAndReceptionReportData(criteria)
        Assert.Equal("R-1", data.Documents.Single().DocumentNumber)
        Assert.Equal("Smith, Jane", data.Grantors.Single().Name)
        Assert.Empty(data.Grantees)
        Assert.Empty(data.PrimaryGrantors)
        Assert.Empty(data.Legals)
        Assert.Throws(Of ArgumentNullException)(Sub() _service.GetFeeAndReceptionReportData(Nothing))
    End Sub

    <Fact>
    Public Sub FeeAndReception_FormInitialization()
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        utilities.SetOption(New OptionCriteria With {.OptionKey = "county_name", .OptionValue = "Elm"})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "book_label", .OptionValue = "Liber"})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "use_str", .OptionValue = "1"})
        Dim info = CType(_service.GetFeeAndReceptionReportFormInitializationInfo(1, "srv", "db"), FeeAndReceptionReportFormInitializationInfo)
        Assert.Equal("Elm", info.CountyName)
        Assert.Equal("Liber", info.BookLabel)
        Assert.Equal("Page", info.PageLabel)
        Assert.True(info.AuthorizedToViewRestrictedDocuments)
        Assert.False(info.IsLicensedForExtendedFieldsModule)
        Assert.Equal({"Deeds", "Mortgages"}, info.BookTypes.Select(Function(b) b.Display))
        Assert.Equal("Real Estate", info.Classes.Single().Display)
        Assert.Equal("Acme Title", info.Customers.Single().Display)
        Assert.Equal("Recording", info.Departments.Single().Display)
        Assert.Equal("Conveyances", info.InstrumentTypes.Single().Display)
        Assert.True(info.LegalsSubreportInitializationInfo.UseSectionTownshipRange)
        Assert.False(CType(_service.GetFeeAndReceptionReportFormInitializationInfo(2, "srv", "db"), FeeAndReceptionReportFormInitializationInfo).AuthorizedToViewRestrictedDocuments)
    End Sub

    <Fact>
    Public Sub IndexReport_AndTractIndexScreen()
        Dim items = _service.GetIndexReportData(New IndexReportCriteria With {.StartDate = #3/1/2026#, .EndDate = #3/31/2026#, .PartyType = PartyTypes.Grantor}).Items
        Assert.Equal({"Doe, Jane", "Smith, Jane", "Smith, John A"}, items.Select(Function(i) i.Name))
        Assert.Equal("Warranty Deed, Mortgage", items.Last().Instruments)
        Assert.Equal("Adams, Al", _service.GetIndexReportData(New IndexReportCriteria With {.Name = "ad"}).Items.Single().Name)
        Dim tract = _service.GetTractIndexReportInitializationInfo()
        Assert.False(tract.ShowVolCert)
        Assert.Equal("Vol/Cert", tract.VolCertLabelText)
    End Sub

    <Fact>
    Public Sub ReceiptReport_ByIdAndNumber()
        Dim receipt = _service.GetReceiptReportData(1)
        Assert.Equal("2026-000001", receipt.ReceiptNumber)
        Assert.Equal("Acme Title", receipt.CustomerName)
        Assert.Equal("Administrator", receipt.UserName)
        Assert.Equal(155D, receipt.Total)
        Assert.Equal("R-1", receipt.Items(0).DocumentNumber)
        Assert.Equal(4, _service.GetReceiptReportDataByReceiptNumber("2026-000001").Items.Count)
        Assert.Null(_service.GetReceiptReportDataByReceiptNumber("nope"))
        Assert.Null(_service.GetReceiptReportData(99))
    End Sub

    <Fact>
    Public Sub Adjustments_ItemsAndSummaries()
        Dim items = _service.GetReceiptAdjustmentReportItems(New AdjustmentReportCriteria With {.StartDate = #3/1/2026#, .EndDate = #3/31/2026#})
        Assert.Equal({"Overcharge", "Tax fix"}, items.Select(Function(i) i.Reason).OrderBy(Function(r) r))
        Assert.Equal("2026-000001", items(0).ReceiptNumber)
        Assert.Equal(3, _service.GetReceiptAdjustmentReportItems(New AdjustmentReportCriteria With {.UserId = 1}).Count)
        Dim all = _service.GetReceiptAdjustmentSummaryItems({"T1", "T2"}.ToList(), Nothing)
        Assert.Equal({"Deed Tax:-5.00:1", "Recording Fees:-8.00:2"}, all.Select(Function(s) $"{s.AccountName}:{s.Amount}:{s.AdjustmentCount}"))
        Assert.Equal("Recording Fees", _service.GetReceiptAdjustmentSummaryItems({"T1"}.ToList(), True).Single().AccountName)
        Assert.Throws(Of ArgumentNullException)(Sub() _service.GetReceiptAdjustmentSummaryItems(Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub RevenueSummary_CountsAsTheOptionsSay()
        Dim criteria As New RevenueSummaryReportCriteria(Of RevenueSummaryReportItem) With {.StartDate = #3/1/2026#, .EndDate = #3/2/2026#, .ShowNumberOfPages = True}
        Dim items = _service.GetRevenueSummaryReportData(criteria)
        Assert.False(criteria.ShowNumberOfPages)
        Assert.Equal({"Deed Tax:100.00", "Recording Fees:50.00"}, items.Select(Function(i) $"{i.AccountName}:{i.Amount}"))
        Assert.Null(items(0).NumberOfPages)
        Dim utilities As New UtilitiesService(_db.ConnectionString)
        utilities.SetOption(New OptionCriteria With {.OptionKey = "rpt_rev_summary_show_page_count", .OptionValue = "1"})
        utilities.SetOption(New OptionCriteria With {.OptionKey = "rpt_rev_summary_show_instrument_count", .OptionValue = "True"})
        Dim recording = _service.GetRevenueSummaryReportData(criteria).Last()
        Assert.Equal(5, recording.NumberOfPages)
        Assert.Equal(3, recording.NumberOfInstruments)
        Assert.Empty(_service.GetRevenueSummaryReportData(New RevenueSummaryReportCriteria(Of RevenueSummaryReportItem) With {.StartDate = #5/1/2026#, .EndDate = #5/2/2026#}))
    End Sub

    <Fact>
    Public Sub ReportDefinitions_ReadAndRemoveSubdefinitions()
        Assert.Equal({"Annual", "Standard"}, _service.GetReportDefinitionComboBoxItemsByReportType(ReportTypes.FeeAndReception).Select(Function(i) i.Display))
        Assert.Equal("<sub/>", _service.GetReportLayoutData(2))
        Assert.Equal("Receipt", _service.GetReportName(3))
        Assert.Equal(ReportTypes.Receipt, _service.GetReportTypeForReportDefinition(3))
        Assert.Throws(Of ArgumentException)(Sub() _service.GetReportName(99))
        _service.RemoveSubdefinitionRecordsForReport({1, 2}.ToList())
        Assert.Throws(Of ArgumentException)(Sub() _service.GetReportName(2))
        Assert.Equal("Standard", _service.GetReportName(1))
    End Sub

    <Fact>
    Public Sub BusinessRegistrationsAndPistolLicences()
        Assert.Equal("Elm Bakery", _service.GetBusinessRegistrationReportItem(1).BusinessName)
        Assert.Equal({"Acorn Cafe", "Elm Bakery"}, _service.GetBusinessRegistrationRenewalReportData({1, 2}.ToList()).Select(Function(b) b.BusinessName))
        Assert.Equal("CPL-1", _service.GetCPLRenewalReportItem(1).LicenseNumber)
        Assert.Equal({"Adams", "Young"}, _service.GetCPLRenewalReportData({1, 2, 3}.ToList()).Select(Function(c) c.LastName))
        Assert.Null(_service.GetCPLRenewalReportItem(9))
        Assert.Throws(Of ArgumentNullException)(Sub() _service.GetCPLRenewalReportData(Nothing))
    End Sub

    <Fact>
    Public Sub BirthAndDeathRecords()
        Assert.Equal({"Brown", "Green"}, _service.GetBirthDeathRecords(New BirthDeathRecordsReportCriteria).Select(Function(r) r.LastName))
        Assert.Equal("B-1", _service.GetBirthDeathRecords(New BirthDeathRecordsReportCriteria With {.RecordType = BirthDeathRecordTypes.Birth}).Single().DocumentNumber)
        Assert.Equal("Brown", _service.GetBirthDeathRecords(New BirthDeathRecordsReportCriteria With {.LastName = "br", .EndDate = #2/1/2026#}).Single().LastName)
        Dim abstract = _service.GetDeathAbstract("D-100")
        Assert.Equal("Tom Brown", abstract.DecedentName)
        Assert.Equal("Widowed", abstract.MaritalStatus)
        Assert.Null(_service.GetDeathAbstract("B-1"))
        Assert.True(_service.DeathNumberExists("D-100"))
        Assert.False(_service.DeathNumberExists("B-1"))
    End Sub

    <Fact>
    Public Sub AutoIndexAudit()
        Dim criteria As New AutoIndexAuditReportCriteria With {.StartDate = #3/1/2026#, .EndDate = #4/30/2026#}
        Dim document = _service.GetAutoIndexDocumentsByRange(criteria).Single()
        Assert.Equal("R-1", document.DocumentNumber)
        Assert.Equal(2, document.LegalCount)
        Assert.Equal(1, document.AutoIndexedLegalCount)
        Assert.Equal({CType(77, Integer?), Nothing}, _service.GetAutoIndexedLegalItemIds(1))
        Assert.Equal(3, _service.GetRecordedDocumentCount(criteria))
    End Sub

    <Fact>
    Public Sub UserPrintsScreen()
        Call New UtilitiesService(_db.ConnectionString).SetOption(New OptionCriteria With {.OptionKey = "rep_state_usrprnt", .OptionValue = "grid=1", .UserId = 1})
        Dim info = _service.GetUserPrintsCriteriaFormInitializationInfo(1)
        Assert.Equal({"All Users", "Carl Clerk"}, info.UserFilters.Select(Function(u) u.Display))
        Assert.Equal("grid=1", info.FormState)
        Assert.Throws(Of ArgumentException)(Sub() _service.GetUserPrintsCriteriaFormInitializationInfo(0))
    End Sub
End Class
