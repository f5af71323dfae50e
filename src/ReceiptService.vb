' Acts as a facade over four data-layer processors for receipts, accounts, security and utilities,
' and passes most public calls unchanged to the receipt processor. Each processor sits in a Lazy
' holder, so it is built only on the first call that reads it. That build uses the connection
' string given to the constructor or, when that string is null or whitespace, the processor's
' parameterless constructor. A few methods assemble initialization objects for forms by building
' criteria, calling several processors in turn and copying the results onto one return object.
' Beyond the connection string and the four holders, which only the constructors set, the class
' keeps no state.
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Entities
Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.ExportClasses.FeeStructures
Imports DocuProCommon.Reports.POCO
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.InitializationInfo
Imports DocuProCommon.POCO.Lookups
Imports Processors
Imports DocuProCommon.Core.Attributes

Public Class ReceiptService


#Region "Constructor/Properties"
#Region "Constructor"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Public Sub New()
        ' With no connection string given, _connectionString stays Nothing, so every loader below
        ' falls back to its processor's parameterless constructor.
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Public Sub New(ByVal connectionString As String)
        ' The field is ReadOnly, so a constructor is the only place it can be set. The lazy
        ' factories read it later, when a processor is first requested, not at this point.
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub
#End Region

#Region "Declarations"
    ''' <summary>
    ''' Each holder delays building its processor until .Value is first read. The default Lazy(Of T)
    ''' mode also ensures only one instance is built if two threads ask at the same moment, and
    ''' every later call reuses that instance.
    ''' </summary>
    Private _receiptProcessor As Lazy(Of ReceiptProcessor)
    Private _accountProcessor As Lazy(Of AccountProcessor)
    Private _securityProcessor As Lazy(Of SecurityProcessor)
    Private _utilitiesProcessor As Lazy(Of UtilitiesProcessor)
    ''' <summary>
    ''' Null, empty or whitespace here makes every loader choose the parameterless processor
    ''' constructor.
    ''' </summary>
    Private ReadOnly _connectionString As String
#End Region

#Region "Private Method(s)"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Private Sub _InitializeProcessors()
        ' The lambdas capture Me, so each factory reads _connectionString when its processor is
        ' first requested. Methods that use only the receipt processor never cause the other three
        ' to be built.
        _receiptProcessor = New Lazy(Of ReceiptProcessor)(Function() _LoadReceiptProcessor())
        _accountProcessor = New Lazy(Of AccountProcessor)(Function() _LoadAccountProcessor())
        _utilitiesProcessor = New Lazy(Of UtilitiesProcessor)(Function() _LoadUtilitiesProcessor())
        _securityProcessor = New Lazy(Of SecurityProcessor)(Function() _LoadSecurityProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Private Function _LoadAccountProcessor() As AccountProcessor
        ' IsNullOrWhiteSpace treats Nothing, "" and "   " alike. For example, New ReceiptService("
        ' ") ends up with the same processors as New ReceiptService().
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New AccountProcessor()
        Else
            Return New AccountProcessor(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Private Function _LoadReceiptProcessor() As ReceiptProcessor
        ' Uses the same fallback rule as the account loader, so all four processors always agree
        ' on which connection they use.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New ReceiptProcessor()
        Else
            Return New ReceiptProcessor(_connectionString)
        End If
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Private Function _LoadSecurityProcessor() As SecurityProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New SecurityProcessor()
        Else
            Return New SecurityProcessor(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Private Function _LoadUtilitiesProcessor() As UtilitiesProcessor
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New UtilitiesProcessor()
        Else
            Return New UtilitiesProcessor(_connectionString)
        End If
    End Function
#End Region
#End Region

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetReceiptById(receiptId As Integer) As ReceiptEntity
        ' The first call through any receipt method builds the receipt processor. Later calls
        ' reuse that instance for as long as this service lives.
        Return _receiptProcessor.Value.GetReceiptById(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Sub UpdateReceipt(ByRef receipt As ReceiptEntity)
        ' The parameter is declared ByRef, so a reassignment of receipt in this method would reach
        ' the caller's variable. Here the reference is handed to the processor as received.
        _receiptProcessor.Value.UpdateReceipt(receipt)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Sub AddFeeStructureEntities(feeStructureEntities As List(Of FeeStructureEntity))
        ' The caller's list reference is passed straight through. This layer makes no copy and
        ' does no filtering.
        _receiptProcessor.Value.AddFeeStructureEntities(feeStructureEntities)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Sub AddMissingFeeInputsFromFeeStructureImport(feeInputsToAdd As List(Of FeeInputExport))
        _receiptProcessor.Value.AddMissingFeeInputsFromFeeStructureImport(feeInputsToAdd)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Sub AddEventLogReceiptDetail(receiptEvent As EventLogReceiptDetailsEntity)
        _receiptProcessor.Value.AddEventLogReceiptDetail(receiptEvent)
    End Sub

    ''' <summary>
    ''' The code arrives as a single Char here, while DeleteFeeInput and GetFeeInputValue take a fee
    ''' input code as a String.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function ConvertFeeInputCodeToName(feeInputCode As Char) As String
        Return _receiptProcessor.Value.ConvertFeeInputCodeToName(feeInputCode)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function DeleteCashDrawer(cashDrawerId As Integer) As DeleteModelThatCanBeMadeInactiveResult
        ' The result comes straight from the processor, and nothing at this layer reads or changes
        ' it.
        Return _receiptProcessor.Value.DeleteCashDrawer(cashDrawerId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function DeleteFeeInput(feeInputId As Integer, feeInputCode As String) As List(Of ValidationItem)
        ' The caller gets the processor's list of validation items as is. Both the id and the code
        ' are forwarded, and neither is checked here.
        Return _receiptProcessor.Value.DeleteFeeInput(feeInputId, feeInputCode)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function DeleteFeeStructure(feeStructureId As Integer) As DeleteModelThatCanBeMadeInactiveResult
        Return _receiptProcessor.Value.DeleteFeeStructure(feeStructureId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function DeletePaymentType(paymentTypeID As Integer) As List(Of ValidationItem)
        Return _receiptProcessor.Value.DeletePaymentType(paymentTypeID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Sub DeleteReceiptAdjustmentType(receiptAdjustmentTypeID As Integer)
        _receiptProcessor.Value.DeleteReceiptAdjustmentType(receiptAdjustmentTypeID)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function DoesFeeStructureRequirePagesInput(feeStructureId As Integer) As Boolean
        Return _receiptProcessor.Value.DoesFeeStructureRequirePagesInput(feeStructureId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function DoesPoaHaveReceipt(poaId As Integer) As Boolean
        Return _receiptProcessor.Value.DoesPoaHaveReceipt(poaId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Sub DeleteReceipt(receiptId As Integer, reverseAutoNumber As Boolean)
        ' reverseAutoNumber is forwarded untouched, so this layer makes no choice about receipt
        ' numbering.
        _receiptProcessor.Value.DeleteReceipt(receiptId, reverseAutoNumber)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Sub DeleteExistingPoaTransactions(poaId As Integer)
        _receiptProcessor.Value.DeleteExistingPoaTransactions(poaId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetCashDrawers(criteria As CashDrawerCriteria) As List(Of CashDrawer)
        ' The Argument.IsNotNull guard runs before .Value is read. Checking the criteria therefore
        ' happens before the receipt processor has to be built.
        Argument.IsNotNull(criteria, "criteria")
        Return _receiptProcessor.Value.GetCashDrawers(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetCashPaymentTypeID() As Integer
        Return _receiptProcessor.Value.GetCashPaymentTypeID()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetCustomFieldGroupsForDropDown(includeAdditionalItemFirst As Boolean,
                                                    additionalItemText As String) As List(Of StandardComboBoxItem)
        Return _receiptProcessor.Value.GetCustomFieldGroupsForDropDown(includeAdditionalItemFirst, additionalItemText)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Public Function GetEditReceiptAdjustmentTypeInitializationInfo() As EditReceiptAdjustmentTypeInitializationInfo
        Dim initializationInfo As New EditReceiptAdjustmentTypeInitializationInfo()
        Dim paymentTypeCriteria As New PaymentTypeCriteria()
        Dim revenueAccountCriteria As New AccountCriteria
        ' Payment types are limited to those flagged as refunds. The empty InitialEntryText is the
        ' text of the first list entry, and the revenue account criteria below use the same empty
        ' text.
        paymentTypeCriteria.IncludeInitialEntry = True
        paymentTypeCriteria.InitialEntryText = ""
        paymentTypeCriteria.OnlyIncludeFlaggedAsRefund = True
        revenueAccountCriteria.IncludeInactive = False
        ' Only active accounts of the revenue-account kind are asked for, each list starting with
        ' the same empty initial entry.
        revenueAccountCriteria.RevenueAccountTypeFilter = RevenueAccountTypes.RevenueAccounts
        revenueAccountCriteria.IncludeInitialEntry = True
        revenueAccountCriteria.InitialEntryText = ""
        ' Payment types come from the receipt processor but revenue accounts come from the account
        ' processor. That makes this one of the calls that can build the account processor.
        initializationInfo.PaymentTypes = _receiptProcessor.Value.GetPaymentTypesForSelection(paymentTypeCriteria)
        initializationInfo.RevenueAccounts = _accountProcessor.Value.GetAccountsForSelection(revenueAccountCriteria)
        Return initializationInfo
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetFeeInputs() As List(Of FeeInput)
        Return _receiptProcessor.Value.GetFeeInputs()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetFeeStructures() As List(Of FeeStructure)
        Return _receiptProcessor.Value.GetFeeStructures()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetFeeStructuresForDropDown(includeAdditionalItemFirst As Boolean,
                                                additionalItemText As String) As List(Of StandardComboBoxItem)
        Return _receiptProcessor.Value.GetFeeStructuresForDropDown(includeAdditionalItemFirst, additionalItemText)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Public Function GetFeeStructuresListInitializationInfo() As FeeStructuresListInitializationInfo
        Dim structuresListInitializationInfo As New FeeStructuresListInitializationInfo()
        ' The nested initialization object is created here so that the next statement has an
        ' object on which to set CustomFields.
        structuresListInitializationInfo.FeeInputInputInitializationInfo = New EditFeeInputInitializationInfo
        ' These are three separate processor calls made in order, custom fields first. Nothing
        ' here groups them into a single read.
        structuresListInitializationInfo.FeeInputInputInitializationInfo.CustomFields = _receiptProcessor.Value.GetCustomFieldsForSelection(True)
        structuresListInitializationInfo.FeeInputs = _receiptProcessor.Value.GetFeeInputs()
        structuresListInitializationInfo.FeeStructures = _receiptProcessor.Value.GetFeeStructures()
        Return structuresListInitializationInfo
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Public Function GetFeeInputSetupDataForExport(feeStructureIds As List(Of Integer)) As FeeSetupExport
        Dim feeSetupExport As New FeeSetupExport
        ' Inputs and structures are both filtered by the same feeStructureIds list, so the export
        ' describes one selection of fee structures. The list is passed as is, with no null check
        ' at this layer.
        feeSetupExport.FeeInputs = _receiptProcessor.Value.GetFeeInputsForExport(feeStructureIds)
        feeSetupExport.FeeStructures = _receiptProcessor.Value.GetFeeStructuresForExport(feeStructureIds)
        Return feeSetupExport
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetFeeItemIDsUsedForReceiptItem(receiptItemID As Integer) As List(Of Integer)
        Return _receiptProcessor.Value.GetFeeItemIDsUsedForReceiptItem(receiptItemID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetFeeInputEntity(feeInputId As Integer) As FeeInputEntity
        Return _receiptProcessor.Value.GetFeeInputEntity(feeInputId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetFeeInputsForReceipt(receiptItemId As Long) As List(Of ReceiptInputEntity)
        ' The receipt item id is a Long here, while GetFeeInputValue and
        ' GetFeeItemIDsUsedForReceiptItem take an Integer.
        Return _receiptProcessor.Value.GetFeeInputsForReceipt(receiptItemId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetFeeItemsToBeViewedAsReceiptLineItems(receiptId) As List(Of FeeItemAsReceiptItem)
        Return _receiptProcessor.Value.GetFeeItemsToBeViewedAsReceiptLineItems(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetIdByNumber(receiptNumber As String) As Integer
        Return _receiptProcessor.Value.GetIdByNumber(receiptNumber)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetMatchingFeeStructures(feeStructureNamesToFind As List(Of String)) As List(Of String)
        Return _receiptProcessor.Value.GetMatchingFeeStructures(feeStructureNamesToFind)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetAccountsWithAdjustmentsOnlySummary(criteria As TransactionCriteria) _
        As List(Of RevenueAccountAdjustmentReportItem)
        Argument.IsNotNull(criteria, "criteria")
        ' As with the other criteria-based reads, the guard runs before the receipt processor is
        ' reached.
        Return _receiptProcessor.Value.GetAccountsWithAdjustmentsOnlySummary(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetActiveReportsCustomReceipts() As List(Of ReceiptReportComboBoxItem)
        Return _receiptProcessor.Value.GetActiveReportsCustomReceipts()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetAdjustmentReceipt(receiptId As Long) As AdjustmentReceipt
        Return _receiptProcessor.Value.GetAdjustmentReceipt(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetAdjustmentTotal(criteria As TransactionCriteria) As Decimal
        Argument.IsNotNull(criteria, "criteria")
        ' Returns the processor's Decimal total for the given transaction criteria. No rounding or
        ' conversion happens at this layer.
        Return _receiptProcessor.Value.GetAdjustmentTotal(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetPaymentTypes(criteria As PaymentTypeCriteria) As List(Of PaymentType)
        Argument.IsNotNull(criteria, "criteria")
        Return _receiptProcessor.Value.GetPaymentTypes(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ConstructorOnly)>
    Public Function GetReceiptAdjustmentInitializationInfo(userId As Integer) As ReceiptAdjustmentFormInitializationInfo
        Dim receiptAdjustmentFormInitializationInfo As New ReceiptAdjustmentFormInitializationInfo()
        Dim receiptAdjustmentTypeCriteria As New ReceiptAdjustmentTypeCriteria()
        Dim paymentTypeCriteria As New PaymentTypeCriteria
        Dim cashDrawerCriteria As New CashDrawerCriteria
        ' Each lookup gets its own criteria. Adjustment types and payment types start with an
        ' initial entry, payment types are limited to refund-flagged ones, and cash drawers
        ' exclude inactive ones.
        receiptAdjustmentTypeCriteria.IncludeInitialEntry = True
        paymentTypeCriteria.IncludeInitialEntry = True
        paymentTypeCriteria.OnlyIncludeFlaggedAsRefund = True
        cashDrawerCriteria.IncludeInactive = False
        ' The three selection lists all come from the receipt processor, filled in the order
        ' adjustment types, cash drawers, payment types.
        receiptAdjustmentFormInitializationInfo.AdjustmentTypes = _receiptProcessor.Value.GetReceiptAdjustmentTypesForSelection(receiptAdjustmentTypeCriteria)
        receiptAdjustmentFormInitializationInfo.CashDrawers = _receiptProcessor.Value.GetCashDrawersForSelection(cashDrawerCriteria)
        receiptAdjustmentFormInitializationInfo.PaymentTypes = _receiptProcessor.Value.GetPaymentTypesForSelection(paymentTypeCriteria)
        ' Each boolean option is read by its key through the utilities processor, which is built
        ' on the first of these reads.
        receiptAdjustmentFormInitializationInfo.UseLongTimeFormat = _
            _utilitiesProcessor.Value.GetBooleanOption(New OptionCriteria() _
                                                       With {.OptionKey = "use_long_time_format"})
        receiptAdjustmentFormInitializationInfo.SetReceiptDateTimeOnSave = _utilitiesProcessor.Value.GetBooleanOption(
            New OptionCriteria() With {.OptionKey = "receipttime_on_save"})
        receiptAdjustmentFormInitializationInfo.SetReceiptDateTimeOnOpen = _utilitiesProcessor.Value.GetBooleanOption(
            New OptionCriteria() With {.OptionKey = "default_receipttime"})
        ' This value uses the two options read just above, so it must stay after them. With
        ' AndAlso, if receipttime_on_save is true, the result is False and the later terms are not
        ' evaluated.
        receiptAdjustmentFormInitializationInfo.LeaveReceiptDateTimeBlank = Not receiptAdjustmentFormInitializationInfo.SetReceiptDateTimeOnSave AndAlso
            Not receiptAdjustmentFormInitializationInfo.SetReceiptDateTimeOnOpen AndAlso
            Not receiptAdjustmentFormInitializationInfo.LeaveReceiptDateTimeBlank
        ' LeaveReceiptTimeBlank takes its value from the option keyed default_receiptdate.
        receiptAdjustmentFormInitializationInfo.LeaveReceiptTimeBlank = _utilitiesProcessor.Value.GetBooleanOption(
            New OptionCriteria() With {.OptionKey = "default_receiptdate"})
        ' These are two separate permission checks for the given user, one for voiding their own
        ' adjustments and one for voiding other users' adjustments. They build the security
        ' processor on first use.
        receiptAdjustmentFormInitializationInfo.CanVoidOwnAdjustment = _securityProcessor.Value.IsUserAuthorized(userId, "adj_void_own")
        receiptAdjustmentFormInitializationInfo.CanVoidOthersAdjustment = _securityProcessor.Value.IsUserAuthorized(userId, "adj_void_otheruser")
        Return receiptAdjustmentFormInitializationInfo
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetReceiptAdjustmentTypes(criteria As ReceiptAdjustmentTypeCriteria) As List(Of ReceiptAdjustmentType)
        Return _receiptProcessor.Value.GetReceiptAdjustmentTypes(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetReceiptReportFeeItems(receiptID As Integer) As List(Of ReceiptFeeItemBreakdown)
        Return _receiptProcessor.Value.GetReceiptReportFeeItems(receiptID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetReceiptTransactionsInfo(receiptId As Integer) As List(Of VoidTransactionInfo)
        Return _receiptProcessor.Value.GetReceiptTransactionsInfo(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetReceiptTypes(includeBlankEntryFirst As Boolean) As List(Of String)
        Return _receiptProcessor.Value.GetReceiptTypes(includeBlankEntryFirst)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetSupportReceiptDetails(receiptId As Long, receiptType As ReceiptTypes) As SupportReceiptDetails
        Dim receiptDetails As New SupportReceiptDetails()
        ' The processor returns a single details item. It is wrapped in a one-element list because
        ' ReceiptDetails is typed as a list of grid items.
        receiptDetails.ReceiptDetails = New List(Of SupportReceiptDetailsGridItem) From {_receiptProcessor.Value.GetSupportReceiptDetails(receiptId)}
        ' Transactions and receipt items are read with the same receiptId in two more separate
        ' processor calls.
        receiptDetails.Transactions = _receiptProcessor.Value.GetSupportTransactionItemsForReceipt(receiptId)
        receiptDetails.ReceiptDetailItems = _receiptProcessor.Value.GetSupportReceiptItemsForReceipt(receiptId)
        Return receiptDetails
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetUnmatchedFeeInputs(feeInputCodesToCheck As List(Of String)) As List(Of String)
        Return _receiptProcessor.Value.GetUnmatchedFeeInputs(feeInputCodesToCheck)
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetVoidReceipt(receiptId As Integer) As VoidAdjustmentInitializationInfo
        Dim voidAdjustmentInitializationInfo As New VoidAdjustmentInitializationInfo()
        ' Only VoidReceipt is set here. Any other members of the returned object keep whatever
        ' values its constructor gives them.
        voidAdjustmentInitializationInfo.VoidReceipt = _receiptProcessor.Value.GetVoidReceipt(receiptId)
        Return voidAdjustmentInitializationInfo
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function IsReferenceRequiredForPaymentType(paymentTypeId As Integer) As Boolean
        Return _receiptProcessor.Value.IsReferenceRequiredForPaymentType(paymentTypeId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Sub RemoveReceipt(receiptID As Integer)
        _receiptProcessor.Value.RemoveReceipt(receiptID)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function IsRevenueAccountSetupForAdjustmentType(adjustmentTypeId As Integer) As Boolean
        Return _receiptProcessor.Value.IsRevenueAccountSetupForAdjustmentType(adjustmentTypeId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function SaveCashDrawer(cashDrawer As CashDrawer, doValidation As Boolean) As List(Of ValidationItem)
        ' doValidation is forwarded so the processor decides whether to validate before saving.
        ' The returned list carries whatever validation items it produces.
        Return _receiptProcessor.Value.SaveCashDrawer(cashDrawer, doValidation)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function SaveFeeInput(ByRef feeInput As FeeInput, doValidation As Boolean) As List(Of ValidationItem)
        ' feeInput is ByRef, so a reassignment in this method would reach the caller. The argument
        ' is forwarded as received.
        Return _receiptProcessor.Value.SaveFeeInput(feeInput, doValidation)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function SaveFeeItem(feeItem As FeeItem, doValidation As Boolean) As List(Of ValidationItem)
        Return _receiptProcessor.Value.SaveFeeItem(feeItem, doValidation)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function SaveFeeStructure(feeStructure As FeeStructure, doValidation As Boolean) As List(Of ValidationItem)
        Return _receiptProcessor.Value.SaveFeeStructure(feeStructure, doValidation)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function SavePaymentType(paymentType As PaymentType, doValidation As Boolean) As List(Of ValidationItem)
        Return _receiptProcessor.Value.SavePaymentType(paymentType, doValidation)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function SaveReceiptAdjustment(adjustment As AdjustmentReceipt, userId As Integer, workstation As String) As _
        List(Of ValidationItem)
        ' Only the adjustment is guarded. userId and workstation are forwarded without any check,
        ' and the guard runs before the receipt processor is reached.
        Argument.IsNotNull(adjustment, "Adjustment")
        Return _receiptProcessor.Value.SaveReceiptAdjustment(adjustment, userId, workstation)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function SaveReceiptAdjustmentType(receiptAdjustmentType As ReceiptAdjustmentType,
                                              doValidation As Boolean) As List(Of ValidationItem)
        ' Uses the same save-with-optional-validation pattern as the other Save methods, with the
        ' processor's validation items returned unchanged.
        Return _receiptProcessor.Value.SaveReceiptAdjustmentType(receiptAdjustmentType, doValidation)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Sub UpdateFeeItemActiveStatus(feeItemId As Integer, isActive As Boolean)
        ' isActive is forwarded as given. This layer does not compare it with the fee item's
        ' current state.
        _receiptProcessor.Value.UpdateFeeItemActiveStatus(feeItemId, isActive)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function ValidateFeeItem(feeItem As FeeItem) As List(Of ValidationItem)
        Return _receiptProcessor.Value.ValidateFeeItem(feeItem)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Sub VoidAdjustmentAndRelatedTransactions(args As VoidAdjustmentArgs)
        ' The void arguments object is passed whole to the processor, and nothing in it is read or
        ' checked here.
        _receiptProcessor.Value.VoidAdjustmentAndRelatedTransactions(args)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetFeeInputValue(receiptItemId As Integer, code As String) As String
        ' Both the receipt item id and the fee input code go to the processor, which produces the
        ' String value returned.
        Return _receiptProcessor.Value.GetFeeInputValue(receiptItemId, code)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetReturnMethods(sourceId As Integer) As List(Of ReturnMethodEntity)
        Return _receiptProcessor.Value.GetReturnMethods(sourceId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetSources() As List(Of SourceEntity)
        ' VB allows a parameterless method to be called without parentheses, so this is an
        ' ordinary call whose list is returned as is.
        Return _receiptProcessor.Value.GetSources
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassesThrough)>
    Public Function GetReturnMethodPrintReturn(sourceName As String, returnMethodName As String) As Boolean
        ' The lookup is by source and return method names rather than by ids, unlike
        ' GetReturnMethods, which takes a source id.
        Return _receiptProcessor.Value.GetReturnMethodPrintReturn(sourceName, returnMethodName)
    End Function
End Class
