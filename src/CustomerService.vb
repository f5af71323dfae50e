' Exposes customer operations to callers by forwarding each call to one of three processors
' (customer, document and utilities), each held in a Lazy so it is built only when a method first
' reads its Value. Both constructors end in _InitializeProcessors, and the optional connection
' string is stored first so each factory can pick a processor constructor from it. Most methods
' are single-line pass-throughs. The list-form and edit-form initialization methods call several
' processors in turn and gather the results into one object a form can load from. Form size and
' location come back as per-user option strings and are parsed here.
Imports DocuProCommon
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO.InitializationInfo
Imports Processors
Imports System.ServiceModel

Public Class CustomerService

    ''' <summary>
    ''' Each Lazy field is assigned once by _InitializeProcessors; the processor inside is created
    ''' on the first Value read and reused by every later call on this service instance.
    ''' </summary>
    Private _customerProcessor As Lazy(Of CustomerProcessor)
    Private _documentProcessor As Lazy(Of DocumentProcessor)
    Private _utilitiesProcessor As Lazy(Of UtilitiesProcessor)
    ''' <summary>
    ''' Stays empty unless the second constructor sets it; an empty, Nothing or whitespace value
    ''' makes every factory use the processors' parameterless constructors.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.AutoProperties)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.AutoProperties)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Sub _InitializeProcessors()
        ' Only the factory delegates are stored here; no processor exists until a method reads
        ' Value. With the default Lazy mode, concurrent first reads build a single instance, and
        ' an exception thrown by a factory is cached and rethrown on each later read.
        _customerProcessor = New Lazy(Of CustomerProcessor)(Function() _LoadCustomerProcessor())
        _utilitiesProcessor = New Lazy(Of UtilitiesProcessor)(Function() _LoadUtilitiesProcessor())
        _documentProcessor = New Lazy(Of DocumentProcessor)(Function() _LoadDocumentProcessor())

    End Sub

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Function _LoadCustomerProcessor() As CustomerProcessor

        ' Whitespace-only text counts as blank, so "  " builds New CustomerProcessor() rather than
        ' passing the spaces on.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New CustomerProcessor()
        Else
            Return New CustomerProcessor(_connectionString)
        End If

    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Function _LoadDocumentProcessor() As DocumentProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New DocumentProcessor()
        Else
            Return New DocumentProcessor(_connectionString)
        End If

    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Function _LoadUtilitiesProcessor() As UtilitiesProcessor

        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New UtilitiesProcessor()
        Else
            Return New UtilitiesProcessor(_connectionString)
        End If

    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Sub AddCustomerGroup(customerId As Integer, groupId As Integer)
        _customerProcessor.Value.AddCustomerGroup(customerId, groupId)
    End Sub

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function CanDeleteReturnMethod(returnMethodId As Integer) As System.Collections.Generic.List(Of Core.ValidationItem)
        ' The processor's validation items are returned unchanged; this layer adds no checks of
        ' its own.
        Return _customerProcessor.Value.CanDeleteReturnMethod(returnMethodId)
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function CanDeleteSource(sourceID As Integer) As System.Collections.Generic.List(Of Core.ValidationItem)
        Return _customerProcessor.Value.CanDeleteSource(sourceID)
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function DeleteCustomer(customerId As Integer) As List(Of Core.ValidationItem)
        Return _customerProcessor.Value.DeleteCustomer(customerId)
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Sub DeleteCustomerGroup(customerId As Integer, groupId As Integer)
        _customerProcessor.Value.DeleteCustomerGroup(customerId, groupId)
    End Sub

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetCustomerBalance(customerId As Integer, asOfDate As Date) As Decimal
        ' The asOfDate is passed as given; GetEditCustomerInitializationInfo makes this same
        ' processor call with the current time.
        Return _customerProcessor.Value.GetCustomerBalance(customerId, asOfDate)
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetCustomerBalance(criteria As CustomerCriteria) As List(Of StandardComboBoxItem)
        Return _customerProcessor.Value.GetCustomerDropDownItems(criteria)
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.AutoProperties)>
    Public Function GetCustomerListInitializationInfo(userId As Integer) As CustomerListInitializationInfo

        ' In VB, assigning to the function name sets the return value, so this object is returned
        ' when the method ends without an explicit Return.
        GetCustomerListInitializationInfo =
            New CustomerListInitializationInfo()

        ' A freshly constructed criteria with no properties set, used once below to fetch the
        ' customer list.
        Dim customersCriteria =
            New CustomerCriteria

        ' Unlike GetEditCustomerInitializationInfo, this version also fills Sources and sets no
        ' Customer, IsNew or CustomerBalance.
        GetCustomerListInitializationInfo.EditCustomerInitializationInfo =
            New EditCustomerInitializationInfo()

        ' As in GetEditCustomerInitializationInfo, the edit form's groups have no "All Customers" entry.
        GetCustomerListInitializationInfo.EditCustomerInitializationInfo.GroupSelections =
            _customerProcessor.Value.GetGroupsForSelection(False, "")

        GetCustomerListInitializationInfo.EditCustomerInitializationInfo.StateSelections =
            _utilitiesProcessor.Value.GetStatesForSelection(True)

        ' Sources come from the document processor, so loading the list form builds that
        ' processor, which the edit method never does.
        GetCustomerListInitializationInfo.EditCustomerInitializationInfo.Sources =
            _documentProcessor.Value.GetSourcesForSelection(True)

        ' The order of reads in this method decides when each processor is first built: the
        ' customer processor, then utilities, then document.
        GetCustomerListInitializationInfo.Customers =
            _customerProcessor.Value.GetCustomers(customersCriteria)

        ' The list form's filter leads with "All Customers".
        GetCustomerListInitializationInfo.GroupSelections =
            _customerProcessor.Value.GetGroupsForSelection(True, "All Customers")

        ' Grid settings are a per-user option read under the key customer_grid_view_settings and
        ' stored as returned, with no parsing.
        GetCustomerListInitializationInfo.GridViewSettings =
            _utilitiesProcessor.Value.GetOption(New OptionCriteria() With {.OptionKey = "customer_grid_view_settings", .UserId = userId})

    End Function

    ''' <summary>
    ''' Each of the four values is a separate per-user option lookup, and they are applied only in
    ''' pairs, so the result never gets a height without a width or an X without a Y.
    ''' </summary>
    Public Function GetCustomerListFormSettingsInitializationInfo(userID As Long) As CustomerListFormSettingsInitializationInfo

        GetCustomerListFormSettingsInitializationInfo =
            New CustomerListFormSettingsInitializationInfo()

        ' CInt(userID) narrows the Long id; an id above Integer.MaxValue raises OverflowException
        ' before any option is read.
        Dim heightString =
            _utilitiesProcessor.Value.GetOption(New OptionCriteria() With {.OptionKey = "customer_grid_size_height", .UserId = CInt(userID)})

        Dim widthString =
            _utilitiesProcessor.Value.GetOption(New OptionCriteria() With {.OptionKey = "customer_grid_size_width", .UserId = CInt(userID)})

        Dim locationXString =
           _utilitiesProcessor.Value.GetOption(New OptionCriteria() With {.OptionKey = "customer_grid_location_x", .UserId = CInt(userID)})

        Dim locationYString =
            _utilitiesProcessor.Value.GetOption(New OptionCriteria() With {.OptionKey = "customer_grid_location_y", .UserId = CInt(userID)})

        ' Both strings must pass IsNumeric or the pair is skipped and the properties keep their
        ' defaults; for example, height "600" with width missing sets neither. CInt rounds to
        ' even, so "600.5" becomes 600, and a numeric string beyond the Integer range passes
        ' IsNumeric but makes CInt throw OverflowException.
        If IsNumeric(heightString) AndAlso IsNumeric(widthString) Then
            GetCustomerListFormSettingsInitializationInfo.FormSizeHeight = CInt(heightString)
            GetCustomerListFormSettingsInitializationInfo.FormSizeWidth = CInt(widthString)
        End If

        ' Location is an independent pair, so a valid location is applied even when the size pair
        ' was rejected.
        If IsNumeric(locationXString) AndAlso IsNumeric(locationYString) Then
            GetCustomerListFormSettingsInitializationInfo.FormLocationXCoordinate = CInt(locationXString)
            GetCustomerListFormSettingsInitializationInfo.FormLocationYCoordinate = CInt(locationYString)
        End If

    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetSourcesForSelection(includeBlankFirstItem As Boolean) As List(Of StandardComboBoxItem)

        Return _documentProcessor.Value.GetSourcesForSelection(includeBlankFirstItem)

    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetCustomerDropDownItems(criteria As CustomerCriteria) As List(Of StandardComboBoxItem)

        Return _customerProcessor.Value.GetCustomerDropDownItems(criteria)

    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetSelectionNameFromCustomerName(customerName As String) As String

        Return _customerProcessor.Value.GetSelectionNameFromCustomerName(customerName)

    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetCustomers(criteria As CustomerCriteria) As System.Collections.Generic.List(Of Customer)

        Return _customerProcessor.Value.GetCustomers(criteria)

    End Function

    ''' <summary>
    ''' A customerId of Nothing means a new customer; a value means the existing customer is loaded.
    ''' </summary>
    Public Function GetEditCustomerInitializationInfo(customerId As Integer?) As EditCustomerInitializationInfo

        GetEditCustomerInitializationInfo = New EditCustomerInitializationInfo()

        If customerId.HasValue Then

            GetEditCustomerInitializationInfo.IsNew = False

            ' Whatever GetCustomer returns is stored as is; this method does not test it for
            ' Nothing.
            GetEditCustomerInitializationInfo.Customer = _customerProcessor.Value.GetCustomer(customerId.Value)

        Else

            GetEditCustomerInitializationInfo.IsNew = True
            ' A new customer gets an empty Customer rather than a lookup.
            GetEditCustomerInitializationInfo.Customer = New Customer()

        End If

        ' Balance is fetched only for an existing customer, as of the current local time; for a
        ' new one CustomerBalance keeps its default.
        If customerId.HasValue Then

            GetEditCustomerInitializationInfo.CustomerBalance = _customerProcessor.Value.GetCustomerBalance(customerId:=customerId.Value, asOfDate:=Now())

        End If

        ' Groups are requested with no blank entry and empty initial text, matching the edit info
        ' built in GetCustomerListInitializationInfo; Sources are not set here.
        GetEditCustomerInitializationInfo.GroupSelections =
            _customerProcessor.Value.GetGroupsForSelection(False, "")

        GetEditCustomerInitializationInfo.StateSelections =
            _utilitiesProcessor.Value.GetStatesForSelection(True)

    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetGroupsForSelection(includeBlankEntry As Boolean, initialEntryText As String) As List(Of StandardComboBoxItem)

        Return _customerProcessor.Value.GetGroupsForSelection(includeBlankEntry, initialEntryText)

    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function SaveCustomer(customer As Customer, ignoreValidation As Boolean) As List(Of Core.ValidationItem)
        Return _customerProcessor.Value.SaveCustomer(customer, ignoreValidation)
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetNumberOfCustomersUsingReturnMethodAsDefault(returnMethodID As Integer) As Integer
        Return _customerProcessor.Value.GetNumberOfCustomersUsingReturnMethodAsDefault(returnMethodID)
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetNumberOfCustomersUsingSourceAsDefault(sourceId As Integer) As Integer
        Return _customerProcessor.Value.GetNumberOfCustomersUsingSourceAsDefault(sourceId)
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetCustomerLookup(userId As Integer) As System.Collections.Generic.List(Of CustomerLookup)
        Return _customerProcessor.Value.GetCustomerLookup(userId)
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetById(customerId As Integer) As CustomerEntity
        ' This check runs before Value is read, so if it throws for an id such as 0, this call
        ' does not build the customer processor.
        Core.Argument.IsNumericAndGreaterThanZero(customerId, "customerID")
        Return _customerProcessor.Value.GetById(customerId)
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(DocuProCommon.Enums.ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetAuthenticatedCustomer(email As String, password As String) As CustomerEntity
        ' Email and password are handed to the processor unchanged; this layer neither validates
        ' nor transforms them.
        Return _customerProcessor.Value.GetAuthenticatedCustomer(email, password)
    End Function


End Class
