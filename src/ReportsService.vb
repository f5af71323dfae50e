Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.Reports.Criteria
Imports DocuProCommon.Reports.DesignerObjects
Imports DocuProCommon.Reports.InitializationInfo
Imports DocuProCommon.Reports.POCO
Imports DocuProCommon.ReportCriteriaForms
Imports DocuProCommon.ReportCriteriaForms.InitializationInfo
Imports DocuProCommon.POCO.Lookups
Imports Processors

''' <summary>
''' Gathers report data and criteria form setup options by delegating to the processors. Each
''' processor is created only the first time one of these methods uses it.
''' </summary>
Public Class ReportsService

	''' <summary>
	''' Each processor field is a Lazy wrapper around the matching loader below, so the first read
	''' of .Value on a given service instance runs that loader once and later reads reuse the same
	''' processor, while processors that no public method touches are never built.
	''' </summary>
	Private _accountProcessor As Lazy(Of AccountProcessor)
	Private _utilitiesProcessor As Lazy(Of UtilitiesProcessor)
	Private _reportsProcessor As Lazy(Of ReportsProcessor)
	Private _securityProcessor As Lazy(Of SecurityProcessor)
	Private _legalsProcessor As Lazy(Of LegalsProcessor)
	Private _relatedDocumentProcessor As Lazy(Of RelatedDocumentProcessor)
	Private _instrumentProcessor As Lazy(Of InstrumentProcessor)
	Private _userProcessor As Lazy(Of UserProcessor)
	Private _departmentProcessor As Lazy(Of DepartmentProcessor)
	Private _customerProcessor As Lazy(Of CustomerProcessor)
	Private _documentProcessor As Lazy(Of DocumentProcessor)
	''' <summary>
	''' Only the constructors set this. The loaders read it when a processor is first used, not when
	''' the service is built.
	''' </summary>
	Private ReadOnly _connectionString As String

    ''' <summary>
    ''' This constructor leaves _connectionString as Nothing, so every loader takes its
    ''' parameterless branch and each processor is built with its own default constructor.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New()

        _InitializeProcessors()

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New(connectionString As String)

        ' The read-only field can only be assigned inside a constructor, so it is set here; the
        ' loaders read it later, when each processor is first needed.
        _connectionString = connectionString

        _InitializeProcessors()

    End Sub

    ''' <summary>
    ''' The lambdas registered here only point at the loaders and build nothing. Lazy created with a
    ''' factory is thread-safe by default, so concurrent first reads still produce one processor,
    ''' and if a loader throws, that exception is cached and thrown again on every later read of the
    ''' same field.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Sub _InitializeProcessors()

		_accountProcessor = New Lazy(Of AccountProcessor)(Function() _
																  _LoadAccountProcessor)
		_utilitiesProcessor = New Lazy(Of UtilitiesProcessor)(Function() _
																  _LoadUtilitiesProcessor)
		_reportsProcessor = New Lazy(Of ReportsProcessor)(Function() _
																  _LoadReportsProcessor)

		_securityProcessor = New Lazy(Of SecurityProcessor)(Function() _
																  _LoadSecurityProcessor)
		_legalsProcessor = New Lazy(Of LegalsProcessor)(Function() _
																  _LoadLegalsProcessor)
		_relatedDocumentProcessor = New Lazy(Of RelatedDocumentProcessor)(Function() _
																  _LoadRelatedDocumentProcessor)

		_userProcessor = New Lazy(Of UserProcessor)(Function() _
																  _LoadUserProcessor)
		_instrumentProcessor = New Lazy(Of InstrumentProcessor)(Function() _
																  _LoadInstrumentProcessor)
		_departmentProcessor = New Lazy(Of DepartmentProcessor)(Function() _
																  _LoadDepartmentProcessor)
		_customerProcessor = New Lazy(Of CustomerProcessor)(Function() _
																  _LoadCustomerProcessor)
		_documentProcessor = New Lazy(Of DocumentProcessor)(Function() _
																  _LoadDocumentProcessor)

    End Sub

	''' <summary>
	''' Fills the party lists for the fee and reception report. The one PartyCriteria is reused:
	''' PartyType is set just before each call, so each set-then-fetch pair must stay together and
	''' in this order. Whenever ShowAddresses is set, results go to PrimaryGrantors and
	''' PrimaryGrantees, whatever ShowAllParties says. Grantors and Grantees are filled only when
	''' ShowAllParties is set and ShowAddresses is not. With neither flag set, nothing is loaded.
	''' </summary>
	Private Sub _LoadFeeAndReceptionReportPartyData(criteria As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem), reportData As FeeAndReceptionReportData, documentIds As List(Of Integer))

		' A new PartyCriteria is built on each call, and its DocumentIds is given the same list
		' object the caller passes in, so the party queries use exactly the ids of the documents
		' already loaded for the report.
		Dim partyCriteria As New PartyCriteria
		With partyCriteria
			' The name transposition settings are copied straight from the report criteria, so the
			' processor decides how names are split and swapped when the flag is set.
			.Deliminate = criteria.TransposeFirstAndLastName
			.DeliminateChar = criteria.TranspositionDeliminateCharachter
			.DocumentIds = documentIds
			' ExcludePrimary and OnlyPrimary are both passed through as given, and nothing here
			' checks whether they conflict.
			.ExcludePrimary = criteria.ExcludePrimary
			.OnlyPrimary = criteria.OnlyPrimary
			If criteria.ShowAllParties Then
				' Worked case: ShowAllParties True and ShowAddresses True makes two calls, Grantor
				' and then Grantee, which fill PrimaryGrantors and PrimaryGrantees and leave
				' Grantors and Grantees untouched.
				If criteria.ShowAddresses Then
					.PartyType = PartyTypes.Grantor
					reportData.PrimaryGrantors = _reportsProcessor.Value.GetFeeAndReceptionReportParties(partyCriteria)
					.PartyType = PartyTypes.Grantee
					reportData.PrimaryGrantees = _reportsProcessor.Value.GetFeeAndReceptionReportParties(partyCriteria)
				Else
					' Worked case: ShowAllParties True and ShowAddresses False makes two calls
					' that fill Grantors and then Grantees, and PrimaryGrantors and
					' PrimaryGrantees stay as the report data was created.
					.PartyType = PartyTypes.Grantor
					reportData.Grantors = _reportsProcessor.Value.GetFeeAndReceptionReportParties(partyCriteria)
					.PartyType = PartyTypes.Grantee
					reportData.Grantees = _reportsProcessor.Value.GetFeeAndReceptionReportParties(partyCriteria)
				End If
			Else
				' These calls and targets match the ShowAllParties branch above, so ShowAllParties
				' makes no difference to the results whenever ShowAddresses is set.
				If criteria.ShowAddresses Then
					.PartyType = PartyTypes.Grantor
					reportData.PrimaryGrantors = _reportsProcessor.Value.GetFeeAndReceptionReportParties(partyCriteria)
					.PartyType = PartyTypes.Grantee
					reportData.PrimaryGrantees = _reportsProcessor.Value.GetFeeAndReceptionReportParties(partyCriteria)
				End If
			End If
		End With

	End Sub

    ''' <summary>
    ''' Each loader is run by its Lazy field at most once per service instance, so the
    ''' connection-string check happens only when that processor is first used.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadAccountProcessor() As AccountProcessor

        ' A null, empty or whitespace connection string falls back to the processor's
        ' parameterless constructor. The same rule applies in every loader below.
        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New AccountProcessor

        Else

            Return New AccountProcessor(_connectionString)

        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadCustomerProcessor() As CustomerProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New CustomerProcessor

        Else

            Return New CustomerProcessor(_connectionString)

        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadDepartmentProcessor() As DepartmentProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New DepartmentProcessor

        Else

            Return New DepartmentProcessor(_connectionString)

        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadDocumentProcessor() As DocumentProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New DocumentProcessor

        Else

            Return New DocumentProcessor(_connectionString)

        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadInstrumentProcessor() As InstrumentProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New InstrumentProcessor

        Else

            Return New InstrumentProcessor(_connectionString)

        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadLegalsProcessor() As LegalsProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New LegalsProcessor

        Else

            Return New LegalsProcessor(_connectionString)

        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadRelatedDocumentProcessor() As RelatedDocumentProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New RelatedDocumentProcessor

        Else

            Return New RelatedDocumentProcessor(_connectionString)

        End If

    End Function

    ''' <summary>
    ''' The reports processor is the one most public methods delegate to, so it is normally created
    ''' by the first report call of any kind.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadReportsProcessor() As ReportsProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New ReportsProcessor

        Else

            Return New ReportsProcessor(_connectionString)

        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadSecurityProcessor() As SecurityProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New SecurityProcessor

        Else

            Return New SecurityProcessor(_connectionString)

        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadUserProcessor() As UserProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New UserProcessor

        Else

            Return New UserProcessor(_connectionString)

        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadUtilitiesProcessor() As UtilitiesProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then

            Return New UtilitiesProcessor

        Else

            Return New UtilitiesProcessor(_connectionString)

        End If

    End Function

	''' <summary>
	''' A pass-through with no argument check, so whatever criteria value is given, including
	''' Nothing, goes straight to the processor.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetIndexReportData(criteria As IndexReportCriteria) As IndexReportData

		Return _reportsProcessor.Value.GetIndexReportData(criteria)

	End Function

	''' <summary>
	''' The single-item lookup passes the id unchecked, while the list version below rejects a null
	''' list first.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetBusinessRegistrationReportItem(businessRegistrationId As Integer) As BusinessRegistrationReportItem

		Return _reportsProcessor.Value.GetBusinessRegistrationReportItem(businessRegistrationId)

	End Function

	''' <summary>
	''' The ids are handed on as one list, so the processor returns the items for the whole batch in
	''' one call.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetBusinessRegistrationRenewalReportData(businessRegistrationIds As List(Of Integer)) As List(Of BusinessRegistrationReportItem)
		' Rejects a null id list before the processor is created.
		Argument.IsNotNull(businessRegistrationIds, "businessRegistrationIds")
		Return _reportsProcessor.Value.GetBusinessRegistrationRenewalReportData(businessRegistrationIds)
	End Function
	
	''' <summary>
	''' The single-item lookup for one CPL id, the counterpart of the list method below.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetCPLRenewalReportItem(cplId As Integer) As CPLRenewalReportItem

		Return _reportsProcessor.Value.GetCPLRenewalReportItem(cplId)

	End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetCPLRenewalReportData(cplIds As List(Of Integer)) As List(Of CPLRenewalReportItem)

		' Rejects a null id list before the processor is created.
		Argument.IsNotNull(cplIds, "cplIds")

		Return _reportsProcessor.Value.GetCPLRenewalReportData(cplIds)

	End Function

	''' <summary>
	''' Assembles the full fee and reception report. Documents are always loaded. Account breakdown,
	''' parties, legals and related documents are added only when their criteria flags are set;
	''' otherwise those members are left as FeeAndReceptionReportData creates them.
	''' </summary>
	Public Function GetFeeAndReceptionReportData(criteria As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem)) As FeeAndReceptionReportData

		' A null criteria throws here, before the reports processor or any other processor is
		' created.
		Argument.IsNotNull(criteria, "criteria")

		' The report data is created empty, and each section below assigns only the members that
		' section owns.
		Dim reportData As New FeeAndReceptionReportData

		' The document query runs for every call whatever the flags say, and its results decide
		' which ids the other sections use.
		reportData.Documents = _reportsProcessor.Value.GetFeeAndReceptionReportDocuments(criteria)

		' Every optional section below is keyed by these ids, so the documents must be fetched
		' first. For example, documents 12, 15 and 40 give the list {12, 15, 40}, and that same
		' list is passed to each loader.
		Dim documentIds As List(Of Integer) = reportData.Documents.Select(Function(document) document.DocumentId).ToList

		If criteria.ShowAccountBreakdown Then
			' The account processor is created only when a report actually asks for the account
			' breakdown.
			reportData.RevenueAccountsBreakdown = _accountProcessor.Value.GetRevenueAccountBreakdownsByDocumentId(documentIds)
		End If

		' The party helper is called only when at least one of its two flags is set. Inside, it
		' picks which lists to fill.
		If criteria.ShowAddresses Or criteria.ShowAllParties Then
			' Within this helper, ShowAddresses decides whether the primary or the full party
			' lists are filled.
			_LoadFeeAndReceptionReportPartyData(criteria, reportData, documentIds)
		End If

		If criteria.ShowLegals Then

			' Only the document id filter is set on the legals criteria; every other member keeps
			' the value LegalsCriteria is created with.
			Dim legalsCriteria As New LegalsCriteria
			legalsCriteria.DocumentIdFilter = documentIds
			reportData.Legals = _legalsProcessor.Value.GetLegalsByDocumentId(legalsCriteria)

		End If

		If criteria.ShowRelatedDocuments Then

			' Both directions of relation are loaded for the same document ids.
			reportData.RelatedToDocuments = _relatedDocumentProcessor.Value.GetRelatedToDocumentsByDocumentId(documentIds)
			reportData.RelatedFromDocuments = _relatedDocumentProcessor.Value.GetRelatedFromDocumentsByDocumentId(documentIds)

		End If

		' The members for sections whose flags were off are returned as they were when the report
		' data was created, so callers must allow for them.
		Return reportData

	End Function

	''' <summary>
	''' Runs the same criteria as the document load inside GetFeeAndReceptionReportData, but returns
	''' the ids alone.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetFeeAndReceptionReportDocumentIds(criteria As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem)) As List(Of Integer)

		' Only the ids are returned here, not the document rows that GetFeeAndReceptionReportData
		' loads.
		Argument.IsNotNull(criteria, "criteria")
		Return _reportsProcessor.Value.GetFeeAndReceptionReportDocumentIds(criteria)

	End Function

	''' <summary>
	''' Unlike its neighbours, this method does no null check on the id list before passing it to
	''' the processor.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetFeeAndReceptionReportInstrumentSummaries(documentIds As List(Of Integer)) As List(Of FeeAndReceptionReportInstrumentSummary)

		Return _reportsProcessor.Value.GetFeeAndReceptionReportInstrumentSummaries(documentIds)

	End Function

    ''' <summary>
    ''' All three arguments are checked before any processor is touched, so an invalid argument
    ''' creates no processor.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Function GetFeeAndReceptionReportFormInitializationInfo(userId As Integer, serverName As String, databaseName As String) As Object

        Argument.IsNotNullOrWhiteSpace(userId, "userId")
        Argument.IsNotNullOrWhiteSpace(serverName, "serverName")
        Argument.IsNotNullOrWhiteSpace(databaseName, "databaseName")

        ' Filling this object makes the first use of six processors: utilities, security,
        ' document, customer, department and instrument.
        Dim formInitializationInfo As New FeeAndReceptionReportFormInitializationInfo

        With formInitializationInfo

            ' Text options are read one key per call through the utilities processor, so each
            ' label and message here is a separate fetch.
            .AssessorTabLabel = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "assessor_tab_label"})
            ' True only if the user holds the "view_res" right.
            .AuthorizedToViewRestrictedDocuments = _securityProcessor.Value.IsUserAuthorized(userId, "view_res")
            ' The book and page labels and the book types come from the document processor; the
            ' book types use a BookTypeCriteria with its default values.
            .BookLabel = _documentProcessor.Value.GetBookLabel()
            .BookTypes = _documentProcessor.Value.GetBookTypeComboBoxItems(New BookTypeCriteria)
            .Classes = _utilitiesProcessor.Value.GetClassComboBoxItems()
            .CountyName = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "county_name"})
            ' Inactive customers are left out of the drop-down.
            .Customers = _customerProcessor.Value.GetCustomerDropDownItems(New CustomerCriteria With {.IncludeInactiveCustomers = False})
            ' Departments are limited to those offered for this user.
            .Departments = _departmentProcessor.Value.GetDepartmentsForSelection(New DepartmentCriteria With {.UserId = userId})
            .Disclaimer = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "fnr_disclaimer"})
            ' The instrument type list is built from instrument groups, using an
            ' InstrumentGroupCriteria with its default values.
            .InstrumentTypes = _instrumentProcessor.Value.GetInstrumentGroupComboBoxItems(New InstrumentGroupCriteria)
            ' The license check is made against the given server and database names.
            .IsLicensedForExtendedFieldsModule = _utilitiesProcessor.Value.IsLicensedFor("XF", serverName, databaseName)
            .PageLabel = _documentProcessor.Value.GetPageLabel()
            ' These three switches are read as boolean options, each with its own key.
            .ShowVolumeCert = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria With {.OptionKey = "show_volcert"})
            .UseMetesAndBounds = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria With {.OptionKey = "use_metes"})
            .UseLongTimeFormat = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria With {.OptionKey = "use_long_time_format"})

            ' The subreport object is created here before its fields are set in the nested With.
            .LegalsSubreportInitializationInfo = New FeeAndReceptionLegalsSubreportInitializationInfo

            ' The nested With works on the subreport object assigned just above, so the object
            ' must exist before any of its members are set.
            With .LegalsSubreportInitializationInfo

                .CustomLabel1 = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "legal_custom1_label"})
                .CustomLabel2 = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "legal_custom2_label"})
                .CustomLabel3 = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "legal_custom3_label"})

                ' A boolean option that the legals subreport receives as LegalSubdivisionOnly.
                .LegalSubdivisionOnly = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria With {.OptionKey = "lgl_subdiv_only"})

                ' Each custom label has a matching show flag, so label N and show flag N are read
                ' in pairs, for N from 1 to 3.
                .ShowCustomLabel1 = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria With {.OptionKey = "show_custom1"})
                .ShowCustomLabel2 = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria With {.OptionKey = "show_custom2"})
                .ShowCustomLabel3 = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria With {.OptionKey = "show_custom3"})

                ' The section-township-range switch for the legals subreport is also read as a
                ' boolean option.
                .UseSectionTownshipRange = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria With {.OptionKey = "use_str"})

            End With

        End With

        ' Returned typed as Object, so callers must cast it back to
        ' FeeAndReceptionReportFormInitializationInfo to read its members.
        Return formInitializationInfo

    End Function

	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetReceiptAdjustmentReportItems(criteria As AdjustmentReportCriteria) As List(Of AdjustmentReportItem)

		' Rejects a null criteria before the processor is created.
		Argument.IsNotNull(criteria, "criteria")
		Return _reportsProcessor.Value.GetReceiptAdjustmentReportItems(criteria)

	End Function

	''' <summary>
	''' affectsCash is nullable and passed to the processor unchanged, so Nothing, True and False
	''' are three distinct inputs and their meaning is left to the processor.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetReceiptAdjustmentSummaryItems(adjustmentTransactionIds As List(Of String), affectsCash As Boolean?) As List(Of AdjustmentSummaryItem)

		' Rejects a null id list before the processor is created.
		Argument.IsNotNull(adjustmentTransactionIds, "adjustmentTransactionIds")
		Return _reportsProcessor.Value.GetReceiptAdjustmentSummaryItems(adjustmentTransactionIds, affectsCash)

	End Function

	''' <summary>
	''' Looks a receipt up by its numeric id; the method below looks one up by its receipt number
	''' string instead.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetReceiptReportData(receiptId As Integer) As ReceiptDesignerDataItem

		Return _reportsProcessor.Value.GetReceiptReportData(receiptId)

	End Function
	
	''' <summary>
	''' The receipt number goes to the processor without any null or empty check.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetReceiptReportDataByReceiptNumber(receiptNumber As String) As ReceiptDesignerDataItem

		Return _reportsProcessor.Value.GetReceiptReportDataByReceiptNumber(receiptNumber)

	End Function	
	
	''' <summary>
	''' Returns the report definitions of the given type as combo box items.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetReportDefinitionComboBoxItemsByReportType(reportType As ReportTypes) As List(Of StandardComboBoxItem)

		Return _reportsProcessor.Value.GetReportDefinitionComboBoxItemsByReportType(reportType)

	End Function

	''' <summary>
	''' The layout is returned as a string, just as the processor gives it.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetReportLayoutData(reportDefinitionId As Integer) As String

		Return _reportsProcessor.Value.GetReportLayoutData(reportDefinitionId)

	End Function

	''' <summary>
	''' Resolves the report name for a definition id with no checks here.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetReportName(reportDefinitionId As Integer) As String

		Return _reportsProcessor.Value.GetReportName(reportDefinitionId)

	End Function

	''' <summary>
	''' Returns the report type stored for a definition, the value
	''' GetReportDefinitionComboBoxItemsByReportType filters on.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetReportTypeForReportDefinition(reportDefinitionId As Integer) As ReportTypes

		Return _reportsProcessor.Value.GetReportTypeForReportDefinition(reportDefinitionId)

	End Function

	''' <summary>
	''' Pass-through in the attribute only, since two option reads come before the delegate call.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetRevenueSummaryReportData(criteria As RevenueSummaryReportCriteria(Of RevenueSummaryReportItem)) As List(Of RevenueSummaryReportItem)

		' These two flags always come from the stored options and overwrite whatever the caller
		' put on criteria. The caller's criteria object is changed. There is no null check, so a
		' null criteria throws here, before the processor is reached.
		criteria.ShowNumberOfPages = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("rpt_rev_summary_show_page_count"))
		criteria.ShowNumberOfInstruments = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("rpt_rev_summary_show_instrument_count"))

		' The processor sees the two flags as just overwritten from the options, not as the caller
		' set them.
		Return _reportsProcessor.Value.GetRevenueSummaryReportData(criteria)

	End Function

    ''' <summary>
    ''' Takes no arguments, and reads the same "show_volcert" option that the fee and reception form
    ''' uses for ShowVolumeCert.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Function GetTractIndexReportInitializationInfo() As TractIndexReportInitializationInfo

        Dim initInfo As New TractIndexReportInitializationInfo

        initInfo.ShowVolCert = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria With {.OptionKey = "show_volcert"})
        initInfo.VolCertLabelText = _documentProcessor.Value.GetVolCertLabel()

        Return initInfo

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Function GetUserPrintsCriteriaFormInitializationInfo(userId As Integer) As UserPrintsReportCriteriaFormInitializationInfo

        ' A user id of zero or below throws here, before the user or utilities processor is
        ' created.
        Argument.IsNumericAndGreaterThanZero(userId, "userId")

        Dim formInitializationInfo As New UserPrintsReportCriteriaFormInitializationInfo

        ' The user list holds only users whose prints are tracked, plus an "all users" entry.
        Dim userCriteria As New UserCriteria With {.OnlyTrackingPrintsUsers = True, _
                                                   .IncludeAllUserEntry = True}

        ' The user list is fetched before the form state, but the two reads do not depend on each
        ' other.
        formInitializationInfo.UserFilters = _userProcessor.Value.GetUsersForSelection(userCriteria)
        ' The saved form state is a per-user option, so it is read with both the user id and the
        ' key.
        formInitializationInfo.FormState = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.UserId = userId, _
                                                                                                        .OptionKey = "rep_state_usrprnt"})

        Return formInitializationInfo

    End Function

    ''' <summary>
    ''' A pass-through with no null check; the ids of the subdefinition records to remove go to the
    ''' processor as given.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub RemoveSubdefinitionRecordsForReport(subDefinitionIdsToRemove As List(Of Integer))

        _reportsProcessor.Value.RemoveSubdefinitionRecordsForReport(subDefinitionIdsToRemove)

    End Sub

	''' <summary>
	''' Birth and death records are returned for the criteria without any argument check here.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetBirthDeathRecords(criteria As BirthDeathRecordsReportCriteria) As List(Of BirthDeathRecordsData)

		Return _reportsProcessor.Value.GetBirthDeathRecords(criteria)

	End Function

	''' <summary>
	''' The death abstract is looked up by document number string, with no checks here.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetDeathAbstract(documentNumber As String) As AbstractOfDeath

		Return _reportsProcessor.Value.GetDeathAbstract(documentNumber)

	End Function

	''' <summary>
	''' Returns whether the processor finds the given death number.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function DeathNumberExists(documentNumber As String) As Boolean

		Return _reportsProcessor.Value.DeathNumberExists(documentNumber)

	End Function

	''' <summary>
	''' Uses the same criteria type as GetRecordedDocumentCount below and returns the documents
	''' themselves instead of a count.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetAutoIndexDocumentsByRange(criteria As AutoIndexAuditReportCriteria) As List(Of AutoIndexDocument)

		Return _reportsProcessor.Value.GetAutoIndexDocumentsByRange(criteria)

	End Function

	''' <summary>
	''' The document id here is a Long, and the processor returns nullable legal item ids, so
	''' callers must handle Nothing entries.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetAutoIndexedLegalItemIds(documentId As Long) As List(Of Integer?)

		Return _reportsProcessor.Value.GetAutoIndexedLegalItemIds(documentId)

	End Function

	''' <summary>
	''' Returns the count for the same kind of audit criteria that GetAutoIndexDocumentsByRange
	''' takes.
	''' </summary>
	<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
	Public Function GetRecordedDocumentCount(criteria As AutoIndexAuditReportCriteria) As Integer

		Return _reportsProcessor.Value.GetRecordedDocumentCount(criteria)

	End Function

End Class
