' Exposes document operations by handing each call to one of six processors, and most methods pass
' their arguments unchanged to a processor method of the same or a similar name. Each processor
' sits behind a Lazy set up in _InitializeProcessors, so it is built on the first call that reads
' its Value and then reused for the life of this service instance. The connection string given to
' the constructor decides which processor constructor runs: a blank or missing string selects the
' parameterless one. Some methods combine processors. The document form reads and writes per-user
' options through the utilities processor. The return-documents form also uses the user,
' department and instrument processors. Resync flagging writes event log entries after resetting
' modified dates.
Imports System.ServiceModel

Imports Processors

Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.InitializationInfo
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.POCO.Results

Public Class DocumentService

    ''' <summary>
    ''' Each field holds a Lazy rather than a processor, so constructing the service does no
    ''' processor work. The fields are assigned only in _InitializeProcessors and never reassigned.
    ''' </summary>
    Private _documentProcessor As Lazy(Of DocumentProcessor)
    Private _utilitiesProcessor As Lazy(Of UtilitiesProcessor)
    Private _departmentProcessor As Lazy(Of DepartmentProcessor)
    Private _userProcessor As Lazy(Of UserProcessor)
    Private _instrumentProcessor As Lazy(Of InstrumentProcessor)
    Private _relatedDocumentProcessor As Lazy(Of RelatedDocumentProcessor)

    ''' <summary>
    ''' Stays String.Empty when the parameterless constructor is used. Every _Load* factory reads an
    ''' empty or whitespace value as a signal to use the processor's own parameterless constructor.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceContainTheseCalls)>
    Public Sub New()

        ' Initialize processors
        _InitializeProcessors()

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceContainTheseCalls)>
    Public Sub New(connectionString As String)

        ' Set before _InitializeProcessors runs, although the factories only read it later, when a
        ' Value is first requested. A Nothing or whitespace argument ends up behaving like the
        ' parameterless constructor.
        _connectionString = connectionString

        ' Initialize processors
        _InitializeProcessors()

    End Sub

    ''' <summary>
    ''' A Lazy(Of T) built from a factory alone uses the thread-safe ExecutionAndPublication mode,
    ''' so concurrent first calls on one service instance build a single processor. If a factory
    ''' throws, Lazy caches that exception and rethrows it on every later Value access.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceContainTheseCalls)>
    Private Sub _InitializeProcessors()

        ' The lambdas capture Me, so each factory reads _connectionString at the moment the
        ' processor is first needed, not when the Lazy is created.
        _documentProcessor = New Lazy(Of DocumentProcessor)(Function() _LoadDocumentProcessor())
        _utilitiesProcessor = New Lazy(Of UtilitiesProcessor)(Function() _LoadUtilitiesProcessor())
        _departmentProcessor = New Lazy(Of DepartmentProcessor)(Function() _LoadDepartmentProcessor())
        _userProcessor = New Lazy(Of UserProcessor)(Function() _LoadUserProcessor())
        _instrumentProcessor = New Lazy(Of InstrumentProcessor)(Function() _LoadInstrumentProcessor())
        _relatedDocumentProcessor = New Lazy(Of RelatedDocumentProcessor)(Function() _LoadRelatedDocumentProcessor())

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceContainTheseCalls)>
    Private Function _LoadDepartmentProcessor() As DepartmentProcessor

        ' All six _Load* functions follow this pattern. For example, a _connectionString of "   "
        ' is whitespace and yields New DepartmentProcessor(), while any non-blank string is passed
        ' through unchanged.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New DepartmentProcessor()
        Else
            Return New DepartmentProcessor(_connectionString)
        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceContainTheseCalls)>
    Private Function _LoadDocumentProcessor() As DocumentProcessor

        ' Same blank-versus-given rule. DocumentProcessor serves nearly every public method below,
        ' so the first such call usually pays its construction cost.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New DocumentProcessor()
        Else
            Return New DocumentProcessor(_connectionString)
        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceContainTheseCalls)>
    Private Function _LoadInstrumentProcessor() As InstrumentProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New InstrumentProcessor()
        Else
            Return New InstrumentProcessor(_connectionString)
        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceContainTheseCalls)>
    Private Function _LoadUserProcessor() As UserProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New UserProcessor()
        Else
            Return New UserProcessor(_connectionString)
        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceContainTheseCalls)>
    Private Function _LoadUtilitiesProcessor() As UtilitiesProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New UtilitiesProcessor()
        Else
            Return New UtilitiesProcessor(_connectionString)
        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceContainTheseCalls)>
    Private Function _LoadRelatedDocumentProcessor() As RelatedDocumentProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New RelatedDocumentProcessor()
        Else
            Return New RelatedDocumentProcessor(_connectionString)
        End If

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub AddDocumentEntity(newDocument As DocumentEntity, primaryInstrumentID As Integer)

        _documentProcessor.Value.AddDocumentEntity(newDocument)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub AddDocumentInstrumentEntity(newDocumentInstrument As DocumentInstrumentEntity)

        _documentProcessor.Value.AddDocumentInstrumentEntity(newDocumentInstrument)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub AddRelatedDocumentEntity(relatedDocument As RelatedDocumentEntity)

        ' Related-document records use their own processor. This call, RelatedExists and
        ' RemoveRelatedDocumentRecord are the only places that build RelatedDocumentProcessor.
        _relatedDocumentProcessor.Value.AddRelatedDocumentEntity(relatedDocument)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub ClearReleasedByOnDocuments(documentsToClearReleasedByField As List(Of String))

        ' Takes document numbers as strings rather than integer ids, and forwards the list exactly
        ' as received.
        _documentProcessor.Value.ClearReleasedByOnDocuments(documentsToClearReleasedByField)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub DeleteBookType(bookTypeID As Integer)

        _documentProcessor.Value.DeleteBookType(bookTypeID)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function DoesDocumentExist(documentId As Integer) As Boolean

        Return _documentProcessor.Value.DoesDocumentExist(documentId)

    End Function

    ''' <summary>
    ''' The three DoesDocumentExist overloads differ only in the lookup key: the id; the number with
    ''' book, page and volCert; or the number within a department. Visual Basic picks the overload
    ''' from the argument types, and each one calls the matching processor overload.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function DoesDocumentExist(docNumber As String, book As String, page As String, volCert As String) As Boolean

        Return _documentProcessor.Value.DoesDocumentExist(docNumber, book, page, volCert)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function DoesDocumentExist(docNumber As String, departmentId As Integer) As Boolean

        Return _documentProcessor.Value.DoesDocumentExist(docNumber, departmentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetPagesInDocument(docNumber As String, departmentId As Integer) As Integer

        Return _documentProcessor.Value.GetPagesInDocument(docNumber, departmentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocument(docNumber As String, departmentId As Integer) As DocumentEntity

        ' Looks up by number within a department, while GetDocumentEntity uses the id and
        ' GetDocumentEntityByNumber takes an optional department filter.
        Return _documentProcessor.Value.GetDocument(docNumber, departmentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function DoDocumentsContainOnlyPrivateImages(documentIds As List(Of Integer)) As Boolean

        Return _documentProcessor.Value.DoDocumentsContainOnlyPrivateImages(documentIds)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function DoDocumentsContainAnyPrivateImages(documentIds As List(Of Integer)) As Boolean

        Return _documentProcessor.Value.DoDocumentsContainAnyPrivateImages(documentIds)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetAssessorNumbersByDocumentId(criteria As AssessorNumberCriteria) As List(Of AssessorNumber)

        Return _documentProcessor.Value.GetAssessorNumbersByDocumentId(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetAssessorNumberID(assessorNumber As String, documentId As Integer) As Integer

        Return _documentProcessor.Value.GetAssessorNumberID(assessorNumber, documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetBookLabel() As String

        Return _documentProcessor.Value.GetBookLabel

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetBookType(bookTypeID As Integer) As BookType

        Return _documentProcessor.Value.GetBookType(bookTypeID)

    End Function

    ''' <summary>
    ''' All eight values are passed by position, in the same order as the processor's parameters.
    ''' Swapping maxPages and pages, or autoRoll and allowOverage, would still compile because the
    ''' types match, but it would change the result without warning.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetBookTypeAutoRollInfo(currentBookNumber As String, currentPageNumber As String, nextAvailablePage As Integer, autoRoll As Boolean, allowOverage As Boolean, maxPages As Integer, pages As Integer, incrementType As IncrementTypes) As AutoRollInfo

        Return _documentProcessor.Value.GetBookTypeAutoRollInfo(currentBookNumber, currentPageNumber, nextAvailablePage, autoRoll, allowOverage, maxPages, pages, incrementType)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetBookTypesList() As List(Of BookTypeListItem)

        Return _documentProcessor.Value.GetBookTypesList

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetBookTypeComboBoxItems(criteria As BookTypeCriteria) As List(Of StandardComboBoxItem)

        Return _documentProcessor.Value.GetBookTypeComboBoxItems(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDepartmentID(documentId As Integer) As Integer

        Return _documentProcessor.Value.GetDepartmentID(documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentClasses(documentId As Integer) As List(Of DocumentClass)

        Return _documentProcessor.Value.GetDocumentClasses(documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentEntity(documentId As Integer) As DocumentEntity

        Return _documentProcessor.Value.GetDocumentEntity(documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentEntityByNumber(documentNumber As String, departmentFilter As Integer?, includeDocInstruments As Boolean) As DocumentEntity

        ' A Nothing departmentFilter is forwarded as is. Any meaning of "no filter" is decided by
        ' the processor.
        Return _documentProcessor.Value.GetDocumentEntityByNumber(documentNumber, departmentFilter, includeDocInstruments)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentIDForEPackageAndSequence(packageNumber As String, documentSequence As Integer, eVendorID As Integer) As Long

        ' Returns Long, as do GetDocumentIdByNumber and GetDocumentIdByNumberAndDepartment, while
        ' most id-taking methods here accept Integer. A caller passing such an id on to those
        ' methods must convert it within Integer range.
        Return _documentProcessor.Value.GetDocumentIDForEPackageAndSequence(packageNumber, documentSequence, eVendorID)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetEarliestDocumentRecordedDate() As Date

        Return _documentProcessor.Value.GetEarliestDocumentRecordedDate

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ServiceContainTheseCalls)>
    Public Function GetDocumentsForDocumentGrids(criteria As DocumentSearchCriteria(Of DocumentsGridDocumentQueryableItem)) As List(Of DocumentsGridDocument)

        ' Get the use_long_time_format option for the criteria
        criteria.UseLongTimeFormat = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria() With {.OptionKey = "use_long_time_format"})

        ' UseLongTimeFormat is written onto the caller's criteria object just above. The same
        ' instance therefore comes back with the flag set, and the option is re-read through the
        ' utilities processor on every call.
        Return _documentProcessor.Value.GetDocumentsForDocumentGrids(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentsRecordedCount(criteria As DocumentsRecordedCriteria) As Integer

        Return _documentProcessor.Value.GetDocumentsRecordedCount(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetPrimaryDocumentInstrumentEntity(documentID As Integer, includeInstrumentEntity As Boolean) As DocumentInstrumentEntity

        Return _documentProcessor.Value.GetPrimaryDocumentInstrumentEntity(documentID, includeInstrumentEntity)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetRecordingVolumeBySourceChartData(criteria As RecordingVolumeBySourceCriteria) As List(Of RecordingVolumeBySourceDataPoint)

        Return _documentProcessor.Value.GetRecordingVolumeBySourceChartData(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentIdsWithNumbers(criteria As DocumentSearchCriteria(Of MinimalDocumentSearchResult)) As List(Of DocumentIDWithNumber)

        ' Argument.IsNotNull runs before _documentProcessor.Value is read, so on this path the
        ' criteria check happens before any processor is created.
        Argument.IsNotNull(criteria, "critera")

        Return _documentProcessor.Value.GetDocumentIdsWithNumbers(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentsForExport(criteria As DocumentExportCriteria) As List(Of DocumentExportResult)

        ' Same ordering as the other guarded methods: the argument check comes before the
        ' processor is touched.
        Argument.IsNotNull(criteria, "DocumentIds")

        Return _documentProcessor.Value.GetDocumentsForExport(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentIds(criteria As GetDocumentIdsCriteria) As List(Of Integer)

        Return _documentProcessor.Value.GetDocumentIds(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentForExtract(documentID As Integer) As DocumentExtract

        Return _documentProcessor.Value.GetDocumentForExtract(documentID)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentIdByNumber(documentNumber As String) As Long

        Return _documentProcessor.Value.GetDocumentIdByNumber(documentNumber)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentIdByNumberAndDepartment(documentNumber As String, departmentID As Integer) As Long

        Return _documentProcessor.Value.GetDocumentIdByNumberAndDepartment(documentNumber, departmentID)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentImagesForDocuments(criteria As GetDocumentImagesCriteria) As List(Of DocumentImage)

        Argument.IsNotNull(criteria, "criteria")

        Return _documentProcessor.Value.GetDocumentImagesForDocuments(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentNumberForDocumentID(documentID As Integer) As String

        Return _documentProcessor.Value.GetDocumentNumberForDocumentID(documentID)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentsForNDRINExport(criteria As DocumentExportCriteria) As List(Of DocumentExportResult)

        Argument.IsNotNull(criteria, "Criteria")

        ' Uses the same processor query as GetDocumentsForExport, with the flag selecting the
        ' variant. The flag is set on the caller's object and never cleared, so reusing that
        ' criteria for GetDocumentsForExport afterwards still carries IsForNDRINExport = True.
        criteria.IsForNDRINExport = True

        Return _documentProcessor.Value.GetDocumentsForExport(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetPageLabel() As String

        Return _documentProcessor.Value.GetPageLabel

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetPreviousDocumentIdByDocumentNumber(criteria As PreviousDocumentCriteria) As Integer

        Argument.IsNotNull(criteria, "Criteria")
        ' Must follow the null check on criteria, because reading criteria.CurrentDocumentNumber
        ' on Nothing would raise a NullReferenceException instead of the argument error.
        Argument.IsNotNullOrWhiteSpace(criteria.CurrentDocumentNumber, "Current Document Number")

        Return _documentProcessor.Value.GetPreviousDocumentIdByDocumentNumber(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetRecordingYearsForSelection() As List(Of StandardComboBoxItem)

        Return _documentProcessor.Value.GetRecordingYearsForSelection

    End Function

    ''' <summary>
    ''' Reads three per-user options, each keyed by userId. Only the properties whose stored value
    ''' is non-blank are filled; the rest stay unset, so the form can tell "never saved" apart from
    ''' a saved value.
    ''' </summary>
    Public Function GetDocumentFormInitializationInfo(userId As Integer) As DocumentFormInitializationInfo

        ' Create the object
        Dim initializationInfo As New DocumentFormInitializationInfo

        ' Fill in the properties

        ' Image Pane Width
        Dim imagePaneWidth = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "doc_frm_image_width", .UserId = userId})
        If Not String.IsNullOrWhiteSpace(imagePaneWidth) Then
            ' CType on the stored string uses Visual Basic conversion. "450" becomes 450, while a
            ' non-numeric value such as "wide" throws InvalidCastException rather than being
            ' skipped.
            initializationInfo.ImagePaneWidth = CType(imagePaneWidth, Integer?)
        End If

        ' Index Pane Width
        Dim indexPaneWidth = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "doc_frm_index_width", .UserId = userId})
        If Not String.IsNullOrWhiteSpace(indexPaneWidth) Then
            ' Same conversion rule as the image width. A value saved as an empty string by
            ' SaveDocumentFormDisplayOptions is blank and never reaches CType.
            initializationInfo.IndexPaneWidth = CType(indexPaneWidth, Integer?)
        End If

        ' Get if we should display the thumbnail view
        Dim thumbNailView = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "doc_frm_thumbnails_open", .UserId = userId})
        If Not String.IsNullOrWhiteSpace(thumbNailView) Then
            ' SaveDocumentFormDisplayOptions stores this flag as "1" or "0". Visual Basic converts
            ' numeric strings to Boolean by comparing them with zero, so "1" reads back as True
            ' and "0" as False; the text "True" or "False" is also accepted.
            initializationInfo.ThumbnailViewOpened = CType(thumbNailView, Boolean?)
        End If

        Return initializationInfo

    End Function

    ''' <summary>
    ''' Writes the same three option keys that GetDocumentFormInitializationInfo reads, so the key
    ''' strings must stay identical in both methods for a saved layout to be restored.
    ''' </summary>
    Public Sub SaveDocumentFormDisplayOptions(initializationinfo As DocumentFormInitializationInfo, userId As Integer)

        ' Save User Specific Screen Options
        _utilitiesProcessor.Value.SetOption(New OptionCriteria With {.OptionKey = "doc_frm_index_width", .OptionValue = initializationinfo.IndexPaneWidth.ToString(), .UserId = userId})

        ' The index width above is written unconditionally; when IndexPaneWidth is Nothing,
        ' Nullable ToString gives an empty string, which the loader treats as blank. The image
        ' width is only written when it has a value, so a width stored earlier is left in place.
        If initializationinfo.ImagePaneWidth.HasValue = True Then
            _utilitiesProcessor.Value.SetOption(New OptionCriteria With {.OptionKey = "doc_frm_image_width", .OptionValue = initializationinfo.ImagePaneWidth.ToString(), .UserId = userId})
        End If

        ' Convert.ToInt32 maps True to 1 and False to 0. The resulting "1" or "0" is the text the
        ' loader converts back to Boolean.
        _utilitiesProcessor.Value.SetOption(New OptionCriteria With {.OptionKey = "doc_frm_thumbnails_open", .OptionValue = Convert.ToInt32(initializationinfo.ThumbnailViewOpened).ToString(), .UserId = userId})
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function TruncateDocumentDataWithChildren() As String

        Return _documentProcessor.Value.TruncateDocumentDataWithChildren()

    End Function

    ''' <summary>
    ''' Assembles the return-documents form setup. It reads the assessor service settings, the
    ''' user's saved control state and the departments the user may select, then blanks a saved
    ''' department choice that is no longer in that list.
    ''' </summary>
    Public Function GetReturnDocumentFormInitializationInfo(userId As Integer) As ReturnDocumentsFormInitializationInfo

        ' Create a new info object
        Dim initializationInfo As New ReturnDocumentsFormInitializationInfo()

        ' Get the web service URL
        Dim assessorURL As String = String.Empty

        ' Default to Eagle
        Dim assessorServiceType = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "ea_service_type"})

        ' Read before, and regardless of, the assessor settings, so it is filled even when no
        ' service is configured.
        initializationInfo.OverrideDaysRemaining = _utilitiesProcessor.Value.GetOverrideDaysRemaining()

        ' A blank service type leaves AssessorServiceType at its default and assessorURL empty,
        ' which later makes IsAssesorServiceDefined False. A non-blank value is compared
        ' case-insensitively with the first type's name, and any other text, including a
        ' misspelling, selects the second type.
        If Not String.IsNullOrWhiteSpace(assessorServiceType) Then
            ' Set the type
            initializationInfo.AssessorServiceType = If(assessorServiceType.Equals("Eagle", StringComparison.OrdinalIgnoreCase) = True, AssessorServiceTypes.Eagle, AssessorServiceTypes.Orion)

            ' Get Service URL
            If initializationInfo.AssessorServiceType = AssessorServiceTypes.Eagle Then
                ' Get the service URL
                assessorURL = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "ea_service_url"})

            ElseIf initializationInfo.AssessorServiceType = AssessorServiceTypes.Orion Then
                ' Get the service URL
                assessorURL = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "orion_service_url"})
            End If
        End If

        ' Set whether an orion or eagle service is defined
        initializationInfo.IsAssesorServiceDefined = Not String.IsNullOrWhiteSpace(assessorURL)

        ' Get the control state value
        initializationInfo.ControlState = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "rtn_doc_state", .UserId = userId})

        Dim departmentIds = _userProcessor.Value.GetUserDepartments(userId)
        ' The user's department ids become the filter, so only departments linked to userId are
        ' listed, plus an extra first item with empty text. The control-state pruning below
        ' matches against this list, so it has to be loaded before that loop.
        initializationInfo.Departments = _departmentProcessor.Value.GetDepartmentsForSelection(New DepartmentCriteria() With {.DepartmentIDFilters = departmentIds, .IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = String.Empty})

        ' Depends on the URL option, not on the type alone. With a type set but no URL, the
        ' instrument groups, image flag, system user and credentials all stay unset.
        If initializationInfo.IsAssesorServiceDefined = True Then

            ' Get the instrument groups
            initializationInfo.InstrumentGroups = _instrumentProcessor.Value.GetInstrumentGroupComboBoxItems(New InstrumentGroupCriteria)

            ' Should we send images to the assessor
            initializationInfo.SendImagesToAssessor = _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria() With {.OptionKey = "ea_service_include_images", .DefaultBooleanValue = True})

            ' Get the system user
            initializationInfo.SystemUserId = _utilitiesProcessor.Value.GetSystemUserId

            ' Set TokenURL and Service Username/Password (if we are using Eagle)
            If initializationInfo.AssessorServiceType = AssessorServiceTypes.Eagle Then

                ' Set Eagle Password and Username
                initializationInfo.AssessorServicePassword = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "ea_service_password"})
                ' Only the option pair for the selected type is read; the other type's fields keep
                ' their defaults.
                initializationInfo.AssessorServiceUsername = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "ea_service_username"})

            ElseIf initializationInfo.AssessorServiceType = AssessorServiceTypes.Orion Then
                ' Get site id & user id from db
                initializationInfo.OrionSiteID = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "orion_service_siteid"})
                initializationInfo.OrionUserID = _utilitiesProcessor.Value.GetOption(New OptionCriteria With {.OptionKey = "orion_service_userid"})

            End If
        End If

        ' Remove control state values from services that are no longer associated with the user
        If initializationInfo.ControlState IsNot Nothing Then

            ' ControlState is a "|"-separated list of name=value pairs, for example
            ' "cboDepartments=Recording|chkOther=1". Each part is examined independently.
            Dim controlStateParts = initializationInfo.ControlState.Split("|"c)
            If controlStateParts.Length > 0 Then
                For Each part In controlStateParts
                    ' Matching is case-insensitive and by substring, so any part whose name merely
                    ' contains cbodepartments is treated as the department control.
                    If part.ToLower.Contains("cbodepartments") Then
                        ' We found the control
                        Dim sCtlValue = part.Split("="c)
                        ' A part with no "=" or with extra "=" signs is left untouched. For
                        ' example, "cboDepartments=A=B" splits into three pieces and is kept as
                        ' is.
                        If sCtlValue.Length = 2 Then
                            ' When there is no match, Replace acts on the whole ControlState
                            ' string and swaps every occurrence of this part for
                            ' "cboDepartments=". The loop keeps iterating the array split from the
                            ' original string, and the other parts keep their order.
                            Dim deptName = sCtlValue(1)
                            ' Compares against each department's DisplayText, ignoring case.
                            ' SingleOrDefault returns Nothing when nothing matches, but throws
                            ' InvalidOperationException if two listed departments share the same
                            ' text ignoring case.
                            Dim matchingDept = initializationInfo.Departments.SingleOrDefault(Function(dept) dept.DisplayText.Equals(deptName, StringComparison.OrdinalIgnoreCase))

                            ' Check the object
                            If matchingDept Is Nothing Then
                                ' Blank this control state value out
                                initializationInfo.ControlState = initializationInfo.ControlState.Replace(part, "cboDepartments=")
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' ControlState may now differ from the stored rtn_doc_state option. The pruned text is
        ' only returned here, never written back.
        Return initializationInfo

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetTotalImageCountForDocuments(documentIds As List(Of Integer), includePrivateImages As Boolean) As Integer

        Return _documentProcessor.Value.GetTotalImageCountForDocuments(documentIds, includePrivateImages)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentsByDateDepartment(recordDateStart As Date?, recordDateEnd As Date?, departments As List(Of Integer)) As IEnumerable(Of DocumentDatesAndDepartment)

        Return _documentProcessor.Value.GetDocumentsByDateDepartment(recordDateStart, recordDateEnd, departments)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentIdNumberRecordDateForDepartment(departmentId As Integer) As List(Of DocumentIdNumberRecordDate)

        Return _documentProcessor.Value.GetDocumentIdNumberRecordDateForDepartment(departmentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetDocumentNotes(documentID As Integer) As String

        Return _documentProcessor.Value.GetDocumentNotes(documentID)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetReturnMethodName(returnMethodId As Integer) As String

        Return _documentProcessor.Value.GetReturnMethodName(returnMethodId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetReturnMethods() As List(Of DocumentReturnMethod)

        Return _documentProcessor.Value.GetReturnMethods

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetReturnMethodsForSelection(criteria As ReturnMethodCriteria) As List(Of StandardComboBoxItem)

        Return _documentProcessor.Value.GetReturnMethodsForSelection(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetSources() As List(Of DocumentSource)

        Return _documentProcessor.Value.GetSources

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetSourceName(sourceId As Integer) As String

        Return _documentProcessor.Value.GetSourceName(sourceId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetUCCDescription(documentId As Integer) As String

        Return _documentProcessor.Value.GetUCCDescription(documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function GetVolCertLabel() As String

        Return _documentProcessor.Value.GetVolCertLabel()

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function IsDocumentAssociatedWithReceipt(documentId As Integer) As String

        Return _documentProcessor.Value.IsDocumentAssociatedWithReceipt(documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function IsDocumentNumberInUseForDepartment(documentNumberToCheck As String, departmentId As Integer) As Boolean

        Argument.IsNotNullOrWhiteSpace(documentNumberToCheck, "documentNumberToCheck")
        ' Both guards run before the processor is reached, so the number and the department id are
        ' checked first on this path.
        Argument.IsNumericAndGreaterThanZero(departmentId, "departmentId")

        Return _documentProcessor.Value.IsDocumentNumberInUseForDepartment(documentNumberToCheck, departmentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function IsDocumentFlaggedForIDoc(documentId As Integer) As Boolean

        Return _documentProcessor.Value.IsDocumentFlaggedForIDoc(documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function IsDocumentInPublicPrintQueue(documentId As Integer) As Boolean

        Return _documentProcessor.Value.IsDocumentInPublicPrintQueue(documentId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function IsAnyReceiptDocumentInPublicPrintQueue(receiptId As Integer) As Boolean

        Return _documentProcessor.Value.IsAnyReceiptDocumentInPublicPrintQueue(receiptId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function SaveBookType(bookType As BookType, doValidation As Boolean) As List(Of ValidationItem)

        ' Get the book label
        Dim bookLabel As String = _documentProcessor.Value.GetBookLabel

        ' Makes two calls on the same processor, reading the label first and then saving with it.
        ' This gives SaveBookType the label current at save time alongside the doValidation
        ' switch.
        Return _documentProcessor.Value.SaveBookType(bookType, doValidation, bookLabel)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function HasAnyAutoBook() As Boolean

        Return _documentProcessor.Value.HasAnyAutoBook

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function RelatedExists(documentId As Integer, relatedId As Integer) As Boolean

        ' Forwards both ids in the same order to the related-document processor; swapping them
        ' would compile because both are Integer.
        Return _relatedDocumentProcessor.Value.RelatedExists(documentId, relatedId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function IsPT55SequenceNumberUsed(sequenceNumber As String, docIDToIgnore As Integer) As Boolean

        Return _documentProcessor.Value.IsPT55SequenceNumberUsed(sequenceNumber, docIDToIgnore)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub RemoveDocument(documentId As Integer)

        _documentProcessor.Value.RemoveDocument(documentId)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub RemoveRelatedDocumentRecord(documentId As Integer, relatedDocNumber As String)

        _relatedDocumentProcessor.Value.RemoveRelatedDocumentRecord(documentId, relatedDocNumber)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub UpdateFileNumber(documentId As Integer, fileNumber As String)

        _documentProcessor.Value.UpdateFileNumber(documentId, fileNumber)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub UpdateDocumentReturnToSelectionName(documentId As Long, returnToSelectionName As String)

        ' documentId is Long here, unlike the Integer ids taken by the neighbouring update
        ' methods, and is forwarded without conversion.
        _documentProcessor.Value.UpdateDocumentReturnToSelectionName(documentId, returnToSelectionName)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub UpdateLastModifiedDateToNow(documentId As Integer)

        _documentProcessor.Value.UpdateLastModifiedDateToNow(documentId)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub UpdateSourcesAndReturnMethods(documentSources As List(Of DocumentSource), documentReturnMethods As List(Of DocumentReturnMethod))

        _documentProcessor.Value.UpdateSourcesAndReturnMethods(documentSources, documentReturnMethods)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Sub UpdateSVQSourceFromParentDocument(parentDocumentID As Integer, svqDocumentNumber As String)

        _documentProcessor.Value.UpdateSVQSourceFromParentDocument(parentDocumentID, svqDocumentNumber)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function ValidateReturnMethod(returnMethod As DocumentReturnMethod) As List(Of ValidationItem)

        ' The public name differs from the processor's ValidateDocumentReturnMethod. The
        ' validation list is returned unchanged.
        Return _documentProcessor.Value.ValidateDocumentReturnMethod(returnMethod)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function ValidateDocumentSource(documentSource As DocumentSource) As List(Of ValidationItem)

        Return _documentProcessor.Value.ValidateDocumentSource(documentSource)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThroughCall)>
    Public Function FlagItemsForResyncing(criteria As DocumentResyncCriteria) As DocumentResyncResult

        ' Call into the processor to set the modifieddate
        Dim resync = _documentProcessor.Value.ResetModifiedDate(criteria)

        ' ResetModifiedDate has already run in both modes. Only when CountOnly is False are event
        ' log entries written: one per document in resync.Documents, each titled "Modified" with
        ' criteria.Reason as details. An empty Documents list still reaches AddEventLogEntities,
        ' as an empty list.
        If criteria.CountOnly = False Then
            ' Create event log entities
            Dim events As New List(Of EventLogEntity)
            ' Computed once outside the loop, so every entry in this batch records the same
            ' workstation value.
            Dim machineName As String = _GetMachineName()
            For Each doc As DocumentEntity In resync.Documents
                ' EventDateTime calls Now for each entry, so entries in one batch can differ
                ' slightly in time. ItemId takes the document's DocumentId, paired with
                ' EventItemTypes.Document.
                Dim newEventLog = New EventLogEntity With {.Title = "Modified",
                                                           .Details = criteria.Reason,
                                                           .ItemId = doc.DocumentId,
                                                           .ItemType = EventItemTypes.Document,
                                                           .EventDateTime = Now,
                                                           .UserId = 1, ' Hard coded id of the admin user
                                                           .Workstation = machineName}
                events.Add(newEventLog)
            Next

            ' Add the log entries
            _utilitiesProcessor.Value.AddEventLogEntities(events)
        End If

        ' Returned whether or not logs were written, so count-only callers receive the processor's
        ' result unchanged.
        Return resync

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PrivateMethodNoLongerCalled)>
    Private Function _GetMachineName() As String

        Dim machineName As String = ""

        Try
            ' GetEnvironmentVariable returns Nothing when CLIENTNAME is unset. The Visual Basic =
            ' operator treats Nothing as equal to "", so that case also falls through to
            ' Environment.MachineName below.
            machineName = Environment.GetEnvironmentVariable("CLIENTNAME")
            ' Remote desktop sessions set CLIENTNAME to the connecting client's name, while a
            ' console session reports "Console". That value is discarded so the local machine name
            ' is used instead.
            If machineName = "Console" Then
                machineName = ""
            End If
        Catch ex As Exception
            ' Any exception while reading the variable, such as a SecurityException, leaves the
            ' name empty rather than failing the resync; the fallback below then supplies a name.
            machineName = ""
        End Try

        If machineName = "" Then
            ' Environment.MachineName is the final fallback. It covers the unset, "Console" and
            ' failed-read cases alike.
            machineName = Environment.MachineName
        End If

        Return machineName

    End Function

End Class
