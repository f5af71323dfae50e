' Acts as a facade that hands instrument-related requests to seven processor objects, each wrapped
' in a Lazy so it is only built the first time a method actually uses it. When the connection
' string given to the constructor is non-blank, every processor is built with it; otherwise each
' processor's parameterless constructor is used. Most public methods forward their arguments
' straight to the instrument processor and return its result unchanged. Two initialization methods
' call several processors in turn and pack the results into one info object for a form.
' GetNewInstrumentWithDefaults builds a new entity whose tab flags come from stored boolean
' options.
Imports DocuProCommon
Imports DocuProCommon.Criteria
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.InitializationInfo
Imports DocuProCommon.OptionsForms.InitializationInfo
Imports DocuProCommon.POCO.Results
Public Class InstrumentService
    ''' <summary>
    ''' Each Lazy field holds only a factory method until its Value is first read; the processor is
    ''' then built once and reused for every later call on this service instance, and a Lazy built
    ''' from a factory alone also makes concurrent first reads create just one instance.
    ''' </summary>
    Private _instrumentProcessor As Lazy(Of Processors.InstrumentProcessor)
    Private _reportsProcessor As Lazy(Of Processors.ReportsProcessor)
    Private _departmentProcessor As Lazy(Of Processors.DepartmentProcessor)
    Private _documentProcessor As Lazy(Of Processors.DocumentProcessor)
    Private _receiptProcessor As Lazy(Of Processors.ReceiptProcessor)
    Private _workflowProcessor As Lazy(Of Processors.WorkflowProcessor)
    Private _utilitiesProcessor As Lazy(Of Processors.UtilitiesProcessor)

    ''' <summary>
    ''' Starts as an empty string, so a service built with the parameterless constructor makes every
    ''' loader fall back to the processors' parameterless constructors; being ReadOnly, it can only
    ''' be set inside a constructor.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Public Sub New()
        ' No connection string is supplied here, so every processor created later through its Lazy
        ' goes down the blank-string branch of its loader.
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Public Sub New(connectionString As String)
        ' The loaders read this field only when a Lazy's Value is first evaluated, not when the
        ' Lazy is created; a value of Nothing or one made only of spaces behaves the same as the
        ' parameterless constructor.
        _connectionString = connectionString

        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Private Sub _InitializeProcessors()
        ' Only the Lazy wrappers are created here; no processor is constructed and nothing is
        ' read, so the order of these assignments has no effect and construction of the service
        ' stays cheap.
        _instrumentProcessor = New Lazy(Of Processors.InstrumentProcessor)(AddressOf _LoadInstrumentProcessor)
        _reportsProcessor = New Lazy(Of Processors.ReportsProcessor)(AddressOf _LoadReportsProcessor)
        _utilitiesProcessor = New Lazy(Of Processors.UtilitiesProcessor)(AddressOf _LoadUtilitiesProcessor)
        _departmentProcessor = New Lazy(Of Processors.DepartmentProcessor)(AddressOf _LoadDepartmentProcessor)
        _documentProcessor = New Lazy(Of Processors.DocumentProcessor)(AddressOf _LoadDocumentProcessor)
        _receiptProcessor = New Lazy(Of Processors.ReceiptProcessor)(AddressOf _LoadReceiptProcessor)
        _workflowProcessor = New Lazy(Of Processors.WorkflowProcessor)(AddressOf _LoadWorkflowProcessor)
    End Sub

    ''' <summary>
    ''' Each loader follows the same rule: String.IsNullOrWhiteSpace is true for Nothing, "" and
    ''' whitespace such as "   ", and in all those cases the processor's parameterless constructor
    ''' is used; any other value is passed through unchanged to the constructor that takes a
    ''' connection string.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Private Function _LoadWorkflowProcessor() As Processors.WorkflowProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.WorkflowProcessor
        End If

        Return New Processors.WorkflowProcessor(_connectionString)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Private Function _LoadDocumentProcessor() As Processors.DocumentProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.DocumentProcessor
        End If

        Return New Processors.DocumentProcessor(_connectionString)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Private Function _LoadReceiptProcessor() As Processors.ReceiptProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.ReceiptProcessor
        End If

        Return New Processors.ReceiptProcessor(_connectionString)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Private Function _LoadDepartmentProcessor() As Processors.DepartmentProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.DepartmentProcessor
        End If

        Return New Processors.DepartmentProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Private Function _LoadInstrumentProcessor() As Processors.InstrumentProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.InstrumentProcessor
        End If

        Return New Processors.InstrumentProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Private Function _LoadReportsProcessor() As Processors.ReportsProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.ReportsProcessor
        End If

        Return New Processors.ReportsProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Private Function _LoadUtilitiesProcessor() As Processors.UtilitiesProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New Processors.UtilitiesProcessor
        End If

        Return New Processors.UtilitiesProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function DeleteInstrument(instrumentID As Integer) As List(Of ValidationItem)
        Return _instrumentProcessor.Value.DeleteInstrument(instrumentID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetInstrumentListing(criteria As InstrumentCriteria) As List(Of InstrumentListItem)
        Return _instrumentProcessor.Value.GetInstrumentListing(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetInstrumentsForSelection(criteria As InstrumentCriteria) As List(Of POCO.Lookups.StandardComboBoxItem)
        Return _instrumentProcessor.Value.GetInstrumentsForSelection(criteria)
    End Function

    ''' <summary>
    ''' Builds a fresh entity in memory and does not save it; the caller gets a new instance on each
    ''' call.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Public Function GetNewInstrumentWithDefaults() As InstrumentEntity
        Dim retVal As New InstrumentEntity

        ' Active and IsDocumentType are always set to True here, no matter what the stored options
        ' say.
        retVal.Active = True
        retVal.IsDocumentType = True
        ' Each tab flag is a separate boolean option lookup through the utilities processor, so
        ' this method makes eight option reads and creates the utilities processor on its first
        ' use; these criteria carry only a key and no user id.
        retVal.ShowMainTab = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("default_main_tab"))
        retVal.ShowNotesTab = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("default_notes_tab"))
        retVal.ShowFeeTab = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("default_fees_tab"))
        retVal.ShowRelatingTab = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("default_relating_tab"))
        retVal.ShowLegalsTab = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("default_legals_tab"))
        retVal.ShowExtendedTab = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("default_ext_tab"))
        retVal.ShowAssessorTab = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("default_assessor_tab"))
        retVal.ShowCollateralTab = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("default_collateral_tab"))

        Return retVal
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetBookTypeAssociatedInstrumentsList() As List(Of AssociatedInstrument)
        Return _instrumentProcessor.Value.GetBookTypeAssociatedInstrumentsList()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetCustomFieldGroupAssociatedInstrumentsList() As List(Of AssociatedInstrument)
        Return _instrumentProcessor.Value.GetCustomFieldGroupAssociatedInstrumentsList()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetDuplicatedInstrumentNames() As List(Of String)
        Return _instrumentProcessor.Value.GetDuplicatedInstrumentNames()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetFeeItemsForDepartmentAndInstrument(instrumentId As Integer, departmentId As Integer) As List(Of FeeItemEntity)
        Return _instrumentProcessor.Value.GetFeeItemsForDepartmentAndInstrument(instrumentId, departmentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetFeeStructureDepartmentInstruments(feeStructureId As Integer, departmentId As Integer) As List(Of DepartmentInstrument)
        Return _instrumentProcessor.Value.GetFeeStructureDepartmentInstruments(feeStructureId, departmentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetInstrumentGroupComboBoxItems(criteria As InstrumentGroupCriteria) As List(Of POCO.Lookups.StandardComboBoxItem)
        Return _instrumentProcessor.Value.GetInstrumentGroupComboBoxItems(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetInstrumentIDsAssciatedToBookType(bookTypeID As Integer) As List(Of Integer)
        Return _instrumentProcessor.Value.GetInstrumentIDsAssociatedToBookType(bookTypeID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetReportDefinitionsForInstrumentType(instrumentTypeId As Integer) As List(Of ReportDefinition)
        Return _instrumentProcessor.Value.GetReportDefinitionsForInstrumentType(instrumentTypeId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetReportDefinitionIdForInstrumentTypeAndReportType(instrumentId As Integer, reportType As ReportTypes) As Integer
        Return _instrumentProcessor.Value.GetReportDefinitionIdForInstrumentTypeAndReportType(instrumentId, reportType)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetInstrumentFormsForInstrumentType(instrumentTypeId As Integer) As List(Of InstrumentForm)
        Return _instrumentProcessor.Value.GetInstrumentFormsForInstrumentType(instrumentTypeId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetInstrumentCount() As Integer
        Return _instrumentProcessor.Value.GetInstrumentCount()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetInstrumentEntity(instrumentId As Integer, includeInstrumentGroups As Boolean) As InstrumentEntity
        Return _instrumentProcessor.Value.GetInstrumentEntity(instrumentId, includeInstrumentGroups)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetInstrumentFormsForInstrumentAndReportType(instrumentTypes As List(Of Integer), reportType As ReportTypes) As List(Of InstrumentForm)
        Return _instrumentProcessor.Value.GetInstrumentFormsForInstrumentAndReportType(instrumentTypes, reportType)
    End Function
    ''' <summary>
    ''' Gathers everything the instrument list form needs in a single call, reading from the
    ''' instrument, document, workflow, receipt and utilities processors; criteria.UserId is also
    ''' used to read the per-user layout options further down.
    ''' </summary>
    Public Function GetInstrumentListInitializationInfo(criteria As InstrumentCriteria, serverName As String, databaseName As String) As InstrumentListInitializationInfo
        Dim retVal = New InstrumentListInitializationInfo
        Dim instrumentGroupCriteria = New InstrumentGroupCriteria
        ' One criteria object serves both workflow schema queries: it is first used with the
        ' document-recording filter and a blank item, then changed for the eRecording query, so
        ' the first GetSchemasForDropDown call must happen before the change at the eRecording
        ' section.
        Dim workflowSchemaCriteria = New WorkflowSchemaCriteria With {.AddBlankItem = True}

        workflowSchemaCriteria.WorkflowTaskTypeFilter = WorkflowTaskTypes.DocumentRecording

        ' The instrument group list for this form gets a leading "All Instruments" entry, unlike
        ' the options form, which uses a default InstrumentGroupCriteria.
        instrumentGroupCriteria.IncludeAdditionalItemFirst = True
        instrumentGroupCriteria.AdditionalFirstItemText = "All Instruments"

        ' Instruments and OriginalInstruments are filled by two separate GetInstrumentListing
        ' calls with the same criteria rather than by sharing one list reference.
        retVal.Instruments = _instrumentProcessor.Value.GetInstrumentListing(criteria)
        retVal.OriginalInstruments = _instrumentProcessor.Value.GetInstrumentListing(criteria)
        retVal.InstrumentGroupSelections = _instrumentProcessor.Value.GetInstrumentGroupComboBoxItems(instrumentGroupCriteria)
        ' The book type list gets a leading item whose text is an empty string.
        retVal.BookTypeComboBoxItems = _documentProcessor.Value.GetBookTypeComboBoxItems(New BookTypeCriteria With {.IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = String.Empty})
        retVal.WorkflowSchemaComboBoxItems = _workflowProcessor.Value.GetSchemasForDropDown(workflowSchemaCriteria)
        retVal.CustomFieldGroupComboBoxItems = _receiptProcessor.Value.GetCustomFieldGroupsForDropDown(True, String.Empty)
        ' Each license flag is a separate IsLicensedFor call with a short code and the given
        ' server and database names.
        retVal.IsLicensedForWorkflow = _utilitiesProcessor.Value.IsLicensedFor("WF", serverName, databaseName)
        retVal.IsLicensedForExtendedFields = _utilitiesProcessor.Value.IsLicensedFor("XF", serverName, databaseName)
        retVal.IsLicensedForeRecording = _utilitiesProcessor.Value.IsLicensedFor("ER", serverName, databaseName)

        ' Switching the shared criteria to the eRecording filter and dropping the blank item
        ' affects only the query below, because the document-recording list has already been
        ' fetched.
        workflowSchemaCriteria.WorkflowTaskTypeFilter = WorkflowTaskTypes.eRecording
        workflowSchemaCriteria.AddBlankItem = False

        retVal.ERecordingSchemaComboBoxItems = _workflowProcessor.Value.GetSchemasForDropDown(workflowSchemaCriteria)

        ' Grid size and location are stored as per-user options keyed by criteria.UserId and come
        ' back as strings that may be empty or non-numeric.
        Dim sHgt = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "instrumen_grid_size_height", .UserId = criteria.UserId})
        Dim sWdth = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "instrumen_grid_size_width", .UserId = criteria.UserId})
        Dim sX = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "instrument_grid_location_x", .UserId = criteria.UserId})
        Dim sY = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "instrument_grid_location_y", .UserId = criteria.UserId})

        ' Height and width are applied only as a pair: with sHgt "600" and sWdth "" neither value
        ' is set, so the info object keeps its own defaults and the form never gets a
        ' half-restored size. The string values are converted implicitly on assignment.
        If IsNumeric(sHgt) AndAlso IsNumeric(sWdth) Then
            retVal.FormHeight = sHgt
            retVal.FormWidth = sWdth
        End If

        ' Location is applied only when both coordinates are numeric. CInt rounds to the nearest
        ' whole number with ties going to even, so "12.5" becomes 12 and "13.5" becomes 14; with
        ' sX "100" and sY "abc" neither coordinate is set.
        If IsNumeric(sX) AndAlso IsNumeric(sY) Then
            retVal.FormXCoordinate = CInt(sX)
            retVal.FormYCoordinate = CInt(sY)
        End If

        ' The stored grid view settings string is handed back unparsed for the caller to apply.
        retVal.GridViewSettings = _utilitiesProcessor.Value.GetOption(New OptionCriteria("instrument_grid_view_settings", criteria.UserId))

        Return retVal
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.InitializationCode)>
    Public Function GetInstrumentOptionsInitializationInfo(instrumentId As Integer, serverName As String, databaseName As String) As InstrumentOptionsInitializationInfo
        Dim retVal = New InstrumentOptionsInitializationInfo
        Dim workflowSchemaCriteria = New WorkflowSchemaCriteria With {.AddBlankItem = True}

        workflowSchemaCriteria.WorkflowTaskTypeFilter = WorkflowTaskTypes.DocumentRecording

        ' Each report type is read as a pair: the available formats come from the reports
        ' processor, and the format currently chosen for this instrument comes from the instrument
        ' processor as a report definition id.
        retVal.CPLRenewalFormatOptions = _reportsProcessor.Value.GetReportDefinitionComboBoxItemsByReportType(ReportTypes.CPLRenewalForms)
        retVal.SelectedCPLRenewalFormat = _instrumentProcessor.Value.GetReportDefinitionIdForInstrumentTypeAndReportType(instrumentId, ReportTypes.CPLRenewalForms)
        retVal.BusinessRegistrationRenewalFormatOptions = _reportsProcessor.Value.GetReportDefinitionComboBoxItemsByReportType(ReportTypes.BusinessRegistrationRenewalForms)
        retVal.SelectedBusinessRegistrationRenewalFormat = _instrumentProcessor.Value.GetReportDefinitionIdForInstrumentTypeAndReportType(instrumentId, ReportTypes.BusinessRegistrationRenewalForms)
        retVal.BusinessRegistrationFormFormatOptions = _reportsProcessor.Value.GetReportDefinitionComboBoxItemsByReportType(ReportTypes.BusinessRegistrationForms)
        retVal.SelectedBusinessRegistrationFormFormat = _instrumentProcessor.Value.GetReportDefinitionIdForInstrumentTypeAndReportType(instrumentId, ReportTypes.BusinessRegistrationForms)
        ' Department rows for the edit grid are looked up by instrument id.
        retVal.DepartmentGridData = _departmentProcessor.Value.GetDepartmentsForEditInstrumentFormGrid(instrumentId)
        retVal.FeeStructuresComboboxItems = _receiptProcessor.Value.GetFeeStructuresForDropDown(True, String.Empty)
        ' A default InstrumentGroupCriteria is used here, so no extra first item is requested for
        ' this list.
        retVal.InstrumentGroupComboBoxItems = _instrumentProcessor.Value.GetInstrumentGroupComboBoxItems(New InstrumentGroupCriteria)
        retVal.BookTypeComboBoxItems = _documentProcessor.Value.GetBookTypeComboBoxItems(New BookTypeCriteria With {.IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = String.Empty})
        retVal.WorkflowSchemaComboBoxItems = _workflowProcessor.Value.GetSchemasForDropDown(workflowSchemaCriteria)

        ' Same shared-criteria pattern as the list form: the document-recording schemas were
        ' fetched above with a blank item, and the eRecording list is fetched below without one.
        workflowSchemaCriteria.WorkflowTaskTypeFilter = WorkflowTaskTypes.eRecording
        workflowSchemaCriteria.AddBlankItem = False

        retVal.ERecordingSchemaComboBoxItems = _workflowProcessor.Value.GetSchemasForDropDown(workflowSchemaCriteria)
        retVal.CustomFieldGroupComboBoxItems = _receiptProcessor.Value.GetCustomFieldGroupsForDropDown(True, String.Empty)
        ' These values come from global options, which take only a key and no user id.
        retVal.AssessorTabLabel = _utilitiesProcessor.Value.GetGlobalOption("assessor_tab_label")
        retVal.IsLicensedForExtendedFields = _utilitiesProcessor.Value.IsLicensedFor("XF", serverName, databaseName)
        retVal.IsLicensedForWorkflow = _utilitiesProcessor.Value.IsLicensedFor("WF", serverName, databaseName)
        retVal.OfficeState = _utilitiesProcessor.Value.GetGlobalOption("office_state")
        retVal.BookLabel = _documentProcessor.Value.GetBookLabel()
        ' Four more license flags are checked here with their own codes; every one is a separate
        ' call to the utilities processor.
        retVal.IsLicensedForBusinessRegistrations = _utilitiesProcessor.Value.IsLicensedFor("BR", serverName, databaseName)
        retVal.IsLicensedForConcealedPistolLicenses = _utilitiesProcessor.Value.IsLicensedFor("CP", serverName, databaseName)
        retVal.IsLicensedForBirthDeath = _utilitiesProcessor.Value.IsLicensedFor("BD", serverName, databaseName)
        retVal.IsLicensedForeRecording = _utilitiesProcessor.Value.IsLicensedFor("ER", serverName, databaseName)
        ' Read as a boolean option with no user id and returned for the form to use.
        retVal.ConvertToUpper = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria("uppercase_instrumenttype"))

        Return retVal
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function ImportInstruments(fileFullPath As String) As InstrumentImportResult
        ' The file path is passed to the processor unchanged; reading the file and building the
        ' result happen there.
        Return _instrumentProcessor.Value.ImportInstruments(fileFullPath)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function IsInstrumentCodeValid(instrumentCode As String) As Boolean
        Return _instrumentProcessor.Value.IsInstrumentCodeValid(instrumentCode)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function IsInstrumentDocumentType(instrumentId As Integer) As Boolean
        Return _instrumentProcessor.Value.IsInstrumentDocumentType(instrumentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Sub UpdateDepartmentInstrumentFeeStructureId(departmentId As Integer, instrumentId As Integer, feeStructureId As Integer)
        ' Forwards the three ids in the order the processor expects: department, then instrument,
        ' then fee structure.
        _instrumentProcessor.Value.UpdateDepartmentInstrumentFeeStructureId(departmentId, instrumentId, feeStructureId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Sub UpdateInstrumentTypeReportDefinition(instrumentTypeId As Integer, reportType As ReportTypes, reportDefinitionId As Integer?)
        ' reportDefinitionId is nullable and is passed through as is, including when it has no
        ' value.
        _instrumentProcessor.Value.UpdateInstrumentTypeReportDefinition(instrumentTypeId, reportType, reportDefinitionId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function DoesInstrumentHaveFeeItemsForDepartment(instrumentId As Integer, departmentId As Integer) As Boolean
        Return _instrumentProcessor.Value.DoesInstrumentHaveFeeItemsForDepartment(instrumentId, departmentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function DoesInstrumentUseAutoBook(instrumentId As Integer) As Boolean
        Return _instrumentProcessor.Value.DoesInstrumentUseAutoBook(instrumentId)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function SaveInstrument(args As SaveInstrumentArgs, doValidation As Boolean) As List(Of ValidationItem)
        Return _instrumentProcessor.Value.SaveInstrument(args, doValidation)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function SaveInstrumentListItems(itemsToSave As List(Of InstrumentListItem), doValidation As Boolean) As List(Of ValidationItem)
        Return _instrumentProcessor.Value.SaveInstrumentListItems(itemsToSave, doValidation)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Sub TruncateInstrumentsTable()
        ' Forwards with no arguments and no check in this method; whatever happens to the
        ' instruments table is decided by the processor.
        _instrumentProcessor.Value.TruncateInstrumentsTable()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcessiveCoverage)>
    Public Function GetInstrumentByName(instrumentName As String) As InstrumentEntity
        Return _instrumentProcessor.Value.GetInstrumentByName(instrumentName)
    End Function
End Class
