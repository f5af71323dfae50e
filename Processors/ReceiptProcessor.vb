Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.ExportClasses.FeeStructures
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Reports.POCO
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' Receipts and what they hold (items, fee inputs entered, fees charged, payments and revenue
''' postings), the fee setup that prices them, payment types, cash drawers, adjustments and voids.
''' </summary>
Partial Public Class ReceiptProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Private Class Members "
    ''' <summary>The fee input code that stands for the number of pages.</summary>
    Private Const _pagesCode As String = "P"
    Private Shared ReadOnly _codeToken As New Regex("[A-Za-z_]\w*")
#End Region
#Region " Receipts "
    Public Function GetReceiptById(receiptId As Integer) As ReceiptEntity
        Using context = CreateContext()
            Return context.Receipts.AsNoTracking().Include(Function(r) r.Items).ThenInclude(Function(i) i.Inputs).
                Include(Function(r) r.Transactions).FirstOrDefault(Function(r) r.ReceiptId = receiptId)
        End Using
    End Function

    ''' <summary>
    ''' Saves the receipt with its items, their inputs and its payments. A new receipt without a
    ''' number takes the next one. Items with a fee structure are priced by its active fee items
    ''' from the inputs entered, and each fee posts to its fee item's revenue account.
    ''' </summary>
    Public Sub UpdateReceipt(ByRef receipt As ReceiptEntity)
        Using context = CreateContext()
            Using transaction = context.Database.BeginTransaction()
                If String.IsNullOrWhiteSpace(receipt.ReceiptNumber) Then receipt.ReceiptNumber = _NextReceiptNumber(context)
                If Not receipt.ReceiptDate.HasValue Then receipt.ReceiptDate = Now
                Dim fees As New List(Of (Item As ReceiptItemEntity, Fee As ReceiptItemFee))
                receipt.Transactions.RemoveAll(Function(t) t.TransactionType = ReceiptTransactionTypes.Revenue)
                For Each item In receipt.Items
                    item.Inputs.ForEach(Sub(i) i.ReceiptInputId = 0)
                    If Not item.FeeStructureId.HasValue Then Continue For
                    Dim structureId As Integer = item.FeeStructureId.Value
                    Dim values = item.Inputs.GroupBy(Function(i) i.FeeInputCode.ToUpperInvariant()).ToDictionary(Function(g) g.Key, Function(g) g.Last().Value)
                    item.Amount = 0
                    For Each feeItem In context.FeeItems.Where(Function(f) f.FeeStructureId = structureId AndAlso f.IsActive).OrderBy(Function(f) f.SortOrder).ToList()
                        Dim amount As Decimal = _EvaluateFormula(feeItem.Formula, values)
                        item.Amount += amount
                        fees.Add((item, New ReceiptItemFee With {.FeeItemId = feeItem.FeeItemId, .Amount = amount}))
                        If feeItem.AccountId.HasValue AndAlso amount <> 0 Then
                            receipt.Transactions.Add(New ReceiptTransactionEntity With {.TransactionType = ReceiptTransactionTypes.Revenue,
                                .AccountId = feeItem.AccountId, .FeeItemId = feeItem.FeeItemId, .PoaId = receipt.PoaId, .Amount = amount})
                        End If
                    Next
                Next
                receipt.Total = receipt.Items.Sum(Function(i) i.Amount)
                For Each receiptTransaction In receipt.Transactions
                    If receiptTransaction.TransactionDate = Nothing Then receiptTransaction.TransactionDate = receipt.ReceiptDate.Value
                    If receiptTransaction.UserId = 0 Then receiptTransaction.UserId = receipt.UserId
                Next
                If receipt.ReceiptId = 0 Then
                    context.Receipts.Add(receipt)
                Else
                    ' Rows that the receipt no longer holds go; inputs and fees are written anew.
                    Dim receiptId As Integer = receipt.ReceiptId
                    Dim keptItemIds = receipt.Items.Select(Function(i) i.ReceiptItemId).ToList()
                    Dim keptTransactionIds = receipt.Transactions.Select(Function(t) t.ReceiptTransactionId).ToList()
                    _DeleteItemRows(context, context.ReceiptItems.Where(Function(i) i.ReceiptId = receiptId AndAlso Not keptItemIds.Contains(i.ReceiptItemId)).Select(Function(i) i.ReceiptItemId).ToList())
                    context.ReceiptInputs.Where(Function(i) keptItemIds.Contains(i.ReceiptItemId)).ExecuteDelete()
                    context.ReceiptItemFees.Where(Function(f) keptItemIds.Contains(f.ReceiptItemId)).ExecuteDelete()
                    context.ReceiptTransactions.Where(Function(t) t.ReceiptId = receiptId AndAlso Not keptTransactionIds.Contains(t.ReceiptTransactionId)).ExecuteDelete()
                    context.Receipts.Update(receipt)
                End If
                context.SaveChanges()
                For Each fee In fees
                    fee.Fee.ReceiptItemId = fee.Item.ReceiptItemId
                    context.ReceiptItemFees.Add(fee.Fee)
                Next
                context.SaveChanges()
                transaction.Commit()
            End Using
        End Using
    End Sub

    Public Function GetIdByNumber(receiptNumber As String) As Integer
        Using context = CreateContext()
            Return context.Receipts.Where(Function(r) r.ReceiptNumber = receiptNumber).Select(Function(r) r.ReceiptId).FirstOrDefault()
        End Using
    End Function

    ''' <summary>
    ''' Deletes the receipt; with reverseAutoNumber, a receipt that took the last number handed out
    ''' gives it back, so the next receipt takes it again.
    ''' </summary>
    Public Sub DeleteReceipt(receiptId As Integer, reverseAutoNumber As Boolean)
        Using context = CreateContext()
            Dim receiptNumber As String = context.Receipts.Where(Function(r) r.ReceiptId = receiptId).Select(Function(r) r.ReceiptNumber).FirstOrDefault()
            RemoveReceipt(receiptId)
            Dim number As Long
            If Not reverseAutoNumber OrElse Not Long.TryParse(receiptNumber, number) Then Return
            Dim lastNumber As Long = context.Database.SqlQueryRaw(Of Long)("SELECT last_value AS ""Value"" FROM receipt_number_seq").Single()
            If lastNumber = number Then context.Database.SqlQuery(Of Long)($"SELECT setval('receipt_number_seq', {number}, false) AS ""Value""").Single()
        End Using
    End Sub

    ''' <summary>Deletes the receipt with everything it holds; its number stays used.</summary>
    Public Sub RemoveReceipt(receiptID As Integer)
        Using context = CreateContext()
            _DeleteItemRows(context, context.ReceiptItems.Where(Function(i) i.ReceiptId = receiptID).Select(Function(i) i.ReceiptItemId).ToList())
            context.ReceiptTransactions.Where(Function(t) t.ReceiptId = receiptID).ExecuteDelete()
            context.Receipts.Where(Function(r) r.ReceiptId = receiptID).ExecuteDelete()
        End Using
    End Sub

    Public Function GetReceiptTypes(includeBlankEntryFirst As Boolean) As List(Of String)
        Dim types = [Enum].GetNames(GetType(ReceiptTypes)).ToList()
        If includeBlankEntryFirst Then types.Insert(0, String.Empty)
        Return types
    End Function

    Public Sub AddEventLogReceiptDetail(receiptEvent As EventLogReceiptDetailsEntity)
        Using context = CreateContext()
            If receiptEvent.EventDateTime = Nothing Then receiptEvent.EventDateTime = Now
            context.EventLogReceiptDetails.Add(receiptEvent)
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Receipt Contents "
    Public Function GetReceiptTransactionsInfo(receiptId As Integer) As List(Of VoidTransactionInfo)
        Using context = CreateContext()
            Dim paymentTypes = context.PaymentTypes.ToDictionary(Function(p) p.PaymentTypeId, Function(p) p.Name)
            Dim accounts = context.Accounts.ToDictionary(Function(a) a.AccountId, Function(a) a.Name)
            Return context.ReceiptTransactions.Where(Function(t) t.ReceiptId = receiptId).OrderBy(Function(t) t.ReceiptTransactionId).AsEnumerable().
                Select(Function(t) New VoidTransactionInfo With {.ReceiptTransactionId = t.ReceiptTransactionId, .ReceiptId = t.ReceiptId,
                    .TransactionType = t.TransactionType, .Amount = t.Amount, .IsVoid = t.IsVoid,
                    .Description = If(t.PaymentTypeId.HasValue, paymentTypes.GetValueOrDefault(t.PaymentTypeId.Value), accounts.GetValueOrDefault(t.AccountId.GetValueOrDefault()))}).ToList()
        End Using
    End Function

    Public Function GetSupportReceiptDetails(receiptId As Long) As SupportReceiptDetailsGridItem
        Using context = CreateContext()
            Return context.Receipts.Where(Function(r) r.ReceiptId = receiptId).
                Select(Function(r) New SupportReceiptDetailsGridItem With {.ReceiptId = r.ReceiptId, .ReceiptNumber = r.ReceiptNumber,
                    .ReceiptType = r.ReceiptType, .ReceiptDate = r.ReceiptDate, .Workstation = r.Workstation, .Total = r.Total, .IsVoid = r.IsVoid,
                    .UserName = context.Users.Where(Function(u) u.UserId = r.UserId).Select(Function(u) u.UserName).FirstOrDefault()}).FirstOrDefault()
        End Using
    End Function

    Public Function GetSupportTransactionItemsForReciept(receiptId As Long) As List(Of ReceiptTransactionEntity)
        Using context = CreateContext()
            Return context.ReceiptTransactions.AsNoTracking().Where(Function(t) t.ReceiptId = receiptId).OrderBy(Function(t) t.ReceiptTransactionId).ToList()
        End Using
    End Function

    Public Function GetSupportReceiptItemsForReceipt(receiptId As Long) As List(Of ReceiptItemEntity)
        Using context = CreateContext()
            Return context.ReceiptItems.AsNoTracking().Include(Function(i) i.Inputs).Where(Function(i) i.ReceiptId = receiptId).OrderBy(Function(i) i.ReceiptItemId).ToList()
        End Using
    End Function

    ''' <summary>Each fee charged on the receipt's items, as a line of its own.</summary>
    Public Function GetFeeItemsToBeViewedAsReceiptLineItems(receiptId As Integer) As List(Of FeeItemAsReceiptItem)
        Using context = CreateContext()
            Return (From item In context.ReceiptItems Where item.ReceiptId = receiptId
                    Join fee In context.ReceiptItemFees On fee.ReceiptItemId Equals item.ReceiptItemId
                    Join feeItem In context.FeeItems On feeItem.FeeItemId Equals fee.FeeItemId
                    Order By item.ReceiptItemId, feeItem.SortOrder
                    Select New FeeItemAsReceiptItem With {.ReceiptItemId = item.ReceiptItemId, .FeeItemId = feeItem.FeeItemId,
                        .Description = feeItem.Description, .AccountId = feeItem.AccountId, .Amount = fee.Amount}).ToList()
        End Using
    End Function

    ''' <summary>The receipt's fees summed by fee item description.</summary>
    Public Function GetReceiptReportFeeItems(receiptID As Integer) As List(Of ReceiptFeeItemBreakdown)
        Return GetFeeItemsToBeViewedAsReceiptLineItems(receiptID).GroupBy(Function(f) f.Description).
            Select(Function(g) New ReceiptFeeItemBreakdown With {.Description = g.Key, .Count = g.Count(), .Amount = g.Sum(Function(f) f.Amount)}).ToList()
    End Function

    Public Function GetFeeItemIDsUsedForReceiptItem(receiptItemID As Integer) As List(Of Integer)
        Using context = CreateContext()
            Return context.ReceiptItemFees.Where(Function(f) f.ReceiptItemId = receiptItemID).Select(Function(f) f.FeeItemId).Distinct().OrderBy(Function(id) id).ToList()
        End Using
    End Function

    Public Function GetFeeInputsForReceipt(receiptItemId As Long) As List(Of ReceiptInputEntity)
        Using context = CreateContext()
            Return context.ReceiptInputs.AsNoTracking().Where(Function(i) i.ReceiptItemId = receiptItemId).OrderBy(Function(i) i.FeeInputCode).ToList()
        End Using
    End Function

    Public Function GetFeeInputValue(receiptItemId As Integer, code As String) As String
        Using context = CreateContext()
            Dim upperCode As String = code.ToUpperInvariant()
            Return If(context.ReceiptInputs.Where(Function(i) i.ReceiptItemId = receiptItemId AndAlso i.FeeInputCode.ToUpper() = upperCode).
                Select(Function(i) i.Value).FirstOrDefault(), String.Empty)
        End Using
    End Function
#End Region
#Region " Fee Structures "
    ''' <summary>Saves the fee structure with the fee items it holds (new ones added, the others updated).</summary>
    Public Function SaveFeeStructure(feeStructure As FeeStructure, doValidation As Boolean) As List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                Dim items = _ValidateName(feeStructure.Name, context.FeeStructures.Where(Function(f) f.FeeStructureId <> feeStructure.FeeStructureId).Select(Function(f) f.Name), "fee structure")
                For Each feeItem In feeStructure.FeeItems
                    items.AddRange(_ValidateFeeItem(context, feeItem, False))
                Next
                If items.Count > 0 Then Return items
            End If
            If feeStructure.FeeStructureId = 0 Then context.FeeStructures.Add(feeStructure) Else context.FeeStructures.Update(feeStructure)
            context.SaveChanges()
            Return New List(Of ValidationItem)
        End Using
    End Function

    Public Function GetFeeStructures() As List(Of FeeStructure)
        Using context = CreateContext()
            Dim structures = context.FeeStructures.AsNoTracking().Include(Function(f) f.FeeItems).OrderBy(Function(f) f.Name).ToList()
            structures.ForEach(Sub(f) f.FeeItems = f.FeeItems.OrderBy(Function(i) i.SortOrder).ToList())
            Return structures
        End Using
    End Function

    Public Function GetFeeStructuresForDropDown(includeAdditionalItemFirst As Boolean, additionalItemText As String) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return _WithInitialEntry(context.FeeStructures.Where(Function(f) f.IsActive).OrderBy(Function(f) f.Name).
                Select(Function(f) New StandardComboBoxItem With {.Value = f.FeeStructureId, .Display = f.Name}).ToList(), includeAdditionalItemFirst, additionalItemText)
        End Using
    End Function

    ''' <summary>Deletes the fee structure with its fee items, or makes it inactive while receipt items use it.</summary>
    Public Function DeleteFeeStructure(feeStructureId As Integer) As DeleteModelThatCanBeMadeInactiveResult
        Using context = CreateContext()
            Dim feeStructure = context.FeeStructures.Find(feeStructureId)
            If feeStructure Is Nothing Then Return New DeleteModelThatCanBeMadeInactiveResult With {.Message = "The fee structure does not exist."}
            If context.ReceiptItems.Any(Function(i) i.FeeStructureId = feeStructureId) Then
                feeStructure.IsActive = False
                context.SaveChanges()
                Return New DeleteModelThatCanBeMadeInactiveResult With {.WasMadeInactive = True,
                    .Message = $"The fee structure {feeStructure.Name} is used by receipts, so it was made inactive instead."}
            End If
            context.FeeItems.Where(Function(f) f.FeeStructureId = feeStructureId).ExecuteDelete()
            context.FeeStructures.Remove(feeStructure)
            context.SaveChanges()
            Return New DeleteModelThatCanBeMadeInactiveResult With {.WasDeleted = True}
        End Using
    End Function

    ''' <summary>True when an active fee item of the structure counts pages.</summary>
    Public Function DoesFeeStructureRequirePagesInput(feeStructureId As Integer) As Boolean
        Using context = CreateContext()
            Return context.FeeItems.Where(Function(f) f.FeeStructureId = feeStructureId AndAlso f.IsActive).Select(Function(f) f.Formula).AsEnumerable().
                Any(Function(formula) _FormulaCodes(formula).Contains(_pagesCode))
        End Using
    End Function

    ''' <summary>Those of the names that fee structures here already have.</summary>
    Public Function GetMatchingFeeStructures(feeStructureNamesToFind As List(Of String)) As List(Of String)
        Using context = CreateContext()
            Dim existing = New HashSet(Of String)(context.FeeStructures.Select(Function(f) f.Name).ToList(), StringComparer.OrdinalIgnoreCase)
            Return feeStructureNamesToFind.Where(Function(n) existing.Contains(n)).ToList()
        End Using
    End Function

    Public Function GetCustomFieldsForSelection(includeBlankFirst As Boolean) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return _WithInitialEntry(context.CustomFields.OrderBy(Function(f) f.Name).
                Select(Function(f) New StandardComboBoxItem With {.Value = f.CustomFieldId, .Display = f.Name}).ToList(), includeBlankFirst, String.Empty)
        End Using
    End Function
#End Region
#Region " Fee Inputs "
    ''' <summary>Saves the fee input; its code is one letter that no other fee input has.</summary>
    Public Function SaveFeeInput(ByRef feeInput As FeeInput, doValidation As Boolean) As List(Of ValidationItem)
        Using context = CreateContext()
            feeInput.Code = If(feeInput.Code, String.Empty).Trim().ToUpperInvariant()
            If doValidation Then
                Dim items As New List(Of ValidationItem)
                Dim code As String = feeInput.Code, feeInputId As Integer = feeInput.FeeInputId
                If Not Regex.IsMatch(code, "^[A-Z]$") Then
                    items.Add(New ValidationItem("Code", "The code must be one letter."))
                ElseIf context.FeeInputs.Any(Function(f) f.Code = code AndAlso f.FeeInputId <> feeInputId) Then
                    items.Add(New ValidationItem("Code", $"The code {code} is used by another fee input."))
                End If
                If String.IsNullOrWhiteSpace(feeInput.Name) Then items.Add(New ValidationItem("Name", "The name is required."))
                If items.Count > 0 Then Return items
            End If
            If feeInput.FeeInputId = 0 Then context.FeeInputs.Add(feeInput) Else context.FeeInputs.Update(feeInput)
            context.SaveChanges()
            Return New List(Of ValidationItem)
        End Using
    End Function

    Public Function GetFeeInputs() As List(Of FeeInput)
        Using context = CreateContext()
            Return context.FeeInputs.AsNoTracking().OrderBy(Function(f) f.Code).ToList()
        End Using
    End Function

    Public Function GetFeeInputEntity(feeInputId As Integer) As FeeInputEntity
        Using context = CreateContext()
            Return context.FeeInputs.Where(Function(f) f.FeeInputId = feeInputId).
                Select(Function(f) New FeeInputEntity With {.FeeInputId = f.FeeInputId, .Code = f.Code, .Name = f.Name, .CustomFieldId = f.CustomFieldId,
                    .CustomFieldName = context.CustomFields.Where(Function(c) c.CustomFieldId = f.CustomFieldId).Select(Function(c) c.Name).FirstOrDefault()}).FirstOrDefault()
        End Using
    End Function

    ''' <summary>Deletes the fee input unless a fee item's formula uses its code.</summary>
    Public Function DeleteFeeInput(feeInputId As Integer, feeInputCode As String) As List(Of ValidationItem)
        Using context = CreateContext()
            Dim code As String = feeInputCode.Trim().ToUpperInvariant()
            Dim usedBy = context.FeeItems.Select(Function(f) New With {f.Description, f.Formula}).AsEnumerable().
                Where(Function(f) _FormulaCodes(f.Formula).Contains(code)).Select(Function(f) f.Description).ToList()
            If usedBy.Count > 0 Then
                Return New List(Of ValidationItem) From {New ValidationItem("Code", $"The fee input {code} is used by the fee items {String.Join(", ", usedBy)}.")}
            End If
            context.FeeInputs.Where(Function(f) f.FeeInputId = feeInputId).ExecuteDelete()
            Return New List(Of ValidationItem)
        End Using
    End Function

    Public Function ConvertFeeInputCodeToName(feeInputCode As Char) As String
        Using context = CreateContext()
            Dim code As String = Char.ToUpperInvariant(feeInputCode).ToString()
            Return If(context.FeeInputs.Where(Function(f) f.Code = code).Select(Function(f) f.Name).FirstOrDefault(), String.Empty)
        End Using
    End Function
#End Region
#Region " Fee Items "
    Public Function SaveFeeItem(feeItem As FeeItem, doValidation As Boolean) As List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                Dim items = _ValidateFeeItem(context, feeItem, True)
                If items.Count > 0 Then Return items
            End If
            If feeItem.FeeItemId = 0 Then context.FeeItems.Add(feeItem) Else context.FeeItems.Update(feeItem)
            context.SaveChanges()
            Return New List(Of ValidationItem)
        End Using
    End Function

    ''' <summary>A fee item needs a description, a fee structure, and a formula of numbers and known fee input codes.</summary>
    Public Function ValidateFeeItem(feeItem As FeeItem) As List(Of ValidationItem)
        Using context = CreateContext()
            Return _ValidateFeeItem(context, feeItem, True)
        End Using
    End Function

    Public Sub UpdateFeeItemActiveStatus(feeItemId As Integer, isActive As Boolean)
        Using context = CreateContext()
            Dim feeItem = context.FeeItems.Find(feeItemId)
            If feeItem Is Nothing Then Return
            feeItem.IsActive = isActive
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Fee Setup Export And Import "
    ''' <summary>The fee inputs that the formulas of the structures' fee items use.</summary>
    Public Function GetFeeInputsForExport(feeStructureIds As List(Of Integer)) As List(Of FeeInputExport)
        Using context = CreateContext()
            Dim codes = context.FeeItems.Where(Function(f) feeStructureIds.Contains(f.FeeStructureId)).Select(Function(f) f.Formula).AsEnumerable().
                SelectMany(Function(formula) _FormulaCodes(formula)).Distinct().ToList()
            Return context.FeeInputs.Where(Function(f) codes.Contains(f.Code)).OrderBy(Function(f) f.Code).
                Select(Function(f) New FeeInputExport With {.Code = f.Code, .Name = f.Name}).ToList()
        End Using
    End Function

    Public Function GetFeeStructuresForExport(feeStructureIds As List(Of Integer)) As List(Of FeeStructureEntity)
        Return GetFeeStructures().Where(Function(f) feeStructureIds.Contains(f.FeeStructureId)).
            Select(Function(f) New FeeStructureEntity With {.FeeStructureId = f.FeeStructureId, .Name = f.Name, .Description = f.Description,
                .IsActive = f.IsActive, .FeeItems = f.FeeItems}).ToList()
    End Function

    ''' <summary>Those of the codes that no fee input here has.</summary>
    Public Function GetUnmatchedFeeInputs(feeInputCodesToCheck As List(Of String)) As List(Of String)
        Using context = CreateContext()
            Dim existing = New HashSet(Of String)(context.FeeInputs.Select(Function(f) f.Code).ToList(), StringComparer.OrdinalIgnoreCase)
            Return feeInputCodesToCheck.Where(Function(c) Not existing.Contains(c)).ToList()
        End Using
    End Function

    Public Sub AddMissingFeeInputsFromFeeStructureImport(feeInputsToAdd As List(Of FeeInputExport))
        Dim missing = GetUnmatchedFeeInputs(feeInputsToAdd.Select(Function(f) f.Code).ToList())
        Using context = CreateContext()
            For Each feeInput In feeInputsToAdd.Where(Function(f) missing.Contains(f.Code))
                context.FeeInputs.Add(New FeeInput With {.Code = feeInput.Code.ToUpperInvariant(), .Name = feeInput.Name})
            Next
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>Adds imported fee structures as new ones; an account that this office lacks is left off the fee item.</summary>
    Public Sub AddFeeStructureEntities(feeStructureEntities As List(Of FeeStructureEntity))
        Using context = CreateContext()
            Dim accountIds = context.Accounts.Select(Function(a) a.AccountId).ToList()
            For Each imported In feeStructureEntities
                context.FeeStructures.Add(New FeeStructure With {.Name = imported.Name, .Description = imported.Description, .IsActive = imported.IsActive,
                    .FeeItems = imported.FeeItems.Select(Function(i) New FeeItem With {.Description = i.Description, .Formula = i.Formula, .SortOrder = i.SortOrder,
                        .IsActive = i.IsActive, .AccountId = If(i.AccountId.HasValue AndAlso accountIds.Contains(i.AccountId.Value), i.AccountId, Nothing)}).ToList()})
            Next
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Payment Types "
    Public Function SavePaymentType(paymentType As PaymentType, doValidation As Boolean) As List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                Dim items = _ValidateName(paymentType.Name, context.PaymentTypes.Where(Function(p) p.PaymentTypeId <> paymentType.PaymentTypeId).Select(Function(p) p.Name), "payment type")
                If items.Count > 0 Then Return items
            End If
            If paymentType.PaymentTypeId = 0 Then context.PaymentTypes.Add(paymentType) Else context.PaymentTypes.Update(paymentType)
            context.SaveChanges()
            Return New List(Of ValidationItem)
        End Using
    End Function

    Public Function GetPaymentTypes(criteria As PaymentTypeCriteria) As List(Of PaymentType)
        Using context = CreateContext()
            Return context.PaymentTypes.AsNoTracking().Where(Function(p) (criteria.IncludeInactive OrElse p.IsActive) AndAlso (Not criteria.OnlyIncludeFlaggedAsRefund OrElse p.IsRefund)).
                OrderBy(Function(p) p.Name).ToList()
        End Using
    End Function

    Public Function GetPaymentTypesForSelection(criteria As PaymentTypeCriteria) As List(Of StandardComboBoxItem)
        Return _WithInitialEntry(GetPaymentTypes(criteria).Select(Function(p) New StandardComboBoxItem(p.PaymentTypeId, p.Name)).ToList(), criteria.IncludeInitialEntry, criteria.InitialEntryText)
    End Function

    ''' <summary>Deletes the payment type unless a transaction or an adjustment type uses it.</summary>
    Public Function DeletePaymentType(paymentTypeID As Integer) As List(Of ValidationItem)
        Using context = CreateContext()
            If context.ReceiptTransactions.Any(Function(t) t.PaymentTypeId = paymentTypeID) OrElse context.ReceiptAdjustmentTypes.Any(Function(a) a.PaymentTypeId = paymentTypeID) Then
                Return New List(Of ValidationItem) From {New ValidationItem("PaymentTypeId", "The payment type is in use and cannot be deleted.")}
            End If
            context.PaymentTypes.Where(Function(p) p.PaymentTypeId = paymentTypeID).ExecuteDelete()
            Return New List(Of ValidationItem)
        End Using
    End Function

    Public Function GetCashPaymentTypeID() As Integer
        Using context = CreateContext()
            Return context.PaymentTypes.Where(Function(p) p.IsCash).OrderBy(Function(p) p.PaymentTypeId).Select(Function(p) p.PaymentTypeId).FirstOrDefault()
        End Using
    End Function

    Public Function IsReferenceRequiredForPaymentType(paymentTypeId As Integer) As Boolean
        Using context = CreateContext()
            Return context.PaymentTypes.Any(Function(p) p.PaymentTypeId = paymentTypeId AndAlso p.IsReferenceRequired)
        End Using
    End Function
#End Region
#Region " Cash Drawers "
    Public Function SaveCashDrawer(cashDrawer As CashDrawer, doValidation As Boolean) As List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                Dim items = _ValidateName(cashDrawer.Name, context.CashDrawers.Where(Function(c) c.CashDrawerId <> cashDrawer.CashDrawerId).Select(Function(c) c.Name), "cash drawer")
                If items.Count > 0 Then Return items
            End If
            If cashDrawer.CashDrawerId = 0 Then context.CashDrawers.Add(cashDrawer) Else context.CashDrawers.Update(cashDrawer)
            context.SaveChanges()
            Return New List(Of ValidationItem)
        End Using
    End Function

    Public Function GetCashDrawers(criteria As CashDrawerCriteria) As List(Of CashDrawer)
        Using context = CreateContext()
            Return context.CashDrawers.AsNoTracking().Where(Function(c) criteria.IncludeInactive OrElse c.IsActive).OrderBy(Function(c) c.Name).ToList()
        End Using
    End Function

    Public Function GetCashDrawersForSelection(criteria As CashDrawerCriteria) As List(Of StandardComboBoxItem)
        Return _WithInitialEntry(GetCashDrawers(criteria).Select(Function(c) New StandardComboBoxItem(c.CashDrawerId, c.Name)).ToList(), criteria.IncludeInitialEntry, criteria.InitialEntryText)
    End Function

    ''' <summary>Deletes the cash drawer, or makes it inactive when payments went into it.</summary>
    Public Function DeleteCashDrawer(cashDrawerId As Integer) As DeleteModelThatCanBeMadeInactiveResult
        Using context = CreateContext()
            Dim cashDrawer = context.CashDrawers.Find(cashDrawerId)
            If cashDrawer Is Nothing Then Return New DeleteModelThatCanBeMadeInactiveResult With {.Message = "The cash drawer does not exist."}
            Dim result As New DeleteModelThatCanBeMadeInactiveResult
            If context.ReceiptTransactions.Any(Function(t) t.CashDrawerId = cashDrawerId) Then
                cashDrawer.IsActive = False
                result.WasMadeInactive = True
                result.Message = $"The cash drawer {cashDrawer.Name} has transactions, so it was made inactive instead."
            Else
                context.CashDrawers.Remove(cashDrawer)
                result.WasDeleted = True
            End If
            context.SaveChanges()
            Return result
        End Using
    End Function
#End Region
#Region " Adjustment Types "
    Public Function SaveReceiptAdjustmentType(receiptAdjustmentType As ReceiptAdjustmentType, doValidation As Boolean) As List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                Dim items = _ValidateName(receiptAdjustmentType.Name, context.ReceiptAdjustmentTypes.
                    Where(Function(a) a.ReceiptAdjustmentTypeId <> receiptAdjustmentType.ReceiptAdjustmentTypeId).Select(Function(a) a.Name), "adjustment type")
                If items.Count > 0 Then Return items
            End If
            If receiptAdjustmentType.ReceiptAdjustmentTypeId = 0 Then context.ReceiptAdjustmentTypes.Add(receiptAdjustmentType) Else context.ReceiptAdjustmentTypes.Update(receiptAdjustmentType)
            context.SaveChanges()
            Return New List(Of ValidationItem)
        End Using
    End Function

    Public Function GetReceiptAdjustmentTypes(criteria As ReceiptAdjustmentTypeCriteria) As List(Of ReceiptAdjustmentType)
        Using context = CreateContext()
            Dim includeInactive As Boolean = criteria IsNot Nothing AndAlso criteria.IncludeInactive
            Return context.ReceiptAdjustmentTypes.AsNoTracking().Where(Function(a) includeInactive OrElse a.IsActive).OrderBy(Function(a) a.Name).ToList()
        End Using
    End Function

    Public Function GetReceiptAdjustmentTypesForSelection(criteria As ReceiptAdjustmentTypeCriteria) As List(Of StandardComboBoxItem)
        Return _WithInitialEntry(GetReceiptAdjustmentTypes(criteria).Select(Function(a) New StandardComboBoxItem(a.ReceiptAdjustmentTypeId, a.Name)).ToList(),
                                 criteria.IncludeInitialEntry, criteria.InitialEntryText)
    End Function

    ''' <summary>Deletes the adjustment type, or makes it inactive when receipts were adjusted by it.</summary>
    Public Sub DeleteReceiptAdjustmentType(receiptAdjustmentTypeID As Integer)
        Using context = CreateContext()
            Dim adjustmentType = context.ReceiptAdjustmentTypes.Find(receiptAdjustmentTypeID)
            If adjustmentType Is Nothing Then Return
            If context.Receipts.Any(Function(r) r.ReceiptAdjustmentTypeId = receiptAdjustmentTypeID) Then adjustmentType.IsActive = False Else context.ReceiptAdjustmentTypes.Remove(adjustmentType)
            context.SaveChanges()
        End Using
    End Sub

    Public Function IsRevenueAccountSetupForAdjustmentType(adjustmentTypeId As Integer) As Boolean
        Using context = CreateContext()
            Return context.ReceiptAdjustmentTypes.Any(Function(a) a.ReceiptAdjustmentTypeId = adjustmentTypeId AndAlso a.AccountId.HasValue)
        End Using
    End Function
#End Region
#Region " Adjustments And Voids "
    ''' <summary>
    ''' Adjusts a receipt by a receipt of its own: Amount posts to the adjustment type's revenue
    ''' account and, with a payment type, is paid out of (negative) or into the cash drawer.
    ''' </summary>
    Public Function SaveReceiptAdjustment(adjustment As AdjustmentReceipt, userId As Integer, workstation As String) As List(Of ValidationItem)
        Using context = CreateContext()
            Dim items As New List(Of ValidationItem)
            Dim original = context.Receipts.AsNoTracking().FirstOrDefault(Function(r) r.ReceiptId = adjustment.OriginalReceiptId)
            If original Is Nothing Then
                items.Add(New ValidationItem("OriginalReceiptId", "The receipt to adjust does not exist."))
            ElseIf original.IsVoid Then
                items.Add(New ValidationItem("OriginalReceiptId", "The receipt to adjust is void."))
            End If
            Dim adjustmentType = context.ReceiptAdjustmentTypes.Find(adjustment.ReceiptAdjustmentTypeId)
            If adjustmentType Is Nothing Then
                items.Add(New ValidationItem("ReceiptAdjustmentTypeId", "The adjustment type is required."))
            ElseIf Not adjustmentType.AccountId.HasValue Then
                items.Add(New ValidationItem("ReceiptAdjustmentTypeId", $"No revenue account is set up for the adjustment type {adjustmentType.Name}."))
            End If
            If adjustment.Amount = 0 Then items.Add(New ValidationItem("Amount", "The amount is required."))
            If adjustment.PaymentTypeId.HasValue Then
                If Not adjustment.CashDrawerId.HasValue Then items.Add(New ValidationItem("CashDrawerId", "The cash drawer is required with a payment type."))
                If IsReferenceRequiredForPaymentType(adjustment.PaymentTypeId.Value) AndAlso String.IsNullOrWhiteSpace(adjustment.Reference) Then
                    items.Add(New ValidationItem("Reference", "The payment type requires a reference."))
                End If
            End If
            If items.Count > 0 Then Return items
            Dim receipt As New ReceiptEntity With {.ReceiptType = ReceiptTypes.Adjustment, .ReceiptNumber = _NextReceiptNumber(context),
                .ReceiptDate = If(adjustment.ReceiptDate, Now), .UserId = userId, .Workstation = workstation, .Notes = adjustment.Notes,
                .OriginalReceiptId = original.ReceiptId, .ReceiptAdjustmentTypeId = adjustmentType.ReceiptAdjustmentTypeId,
                .CustomerId = original.CustomerId, .PoaId = original.PoaId, .Total = adjustment.Amount}
            receipt.Transactions.Add(New ReceiptTransactionEntity With {.TransactionType = ReceiptTransactionTypes.Revenue, .AccountId = adjustmentType.AccountId,
                .Amount = adjustment.Amount, .TransactionDate = receipt.ReceiptDate.Value, .UserId = userId, .PoaId = original.PoaId})
            If adjustment.PaymentTypeId.HasValue Then
                receipt.Transactions.Add(New ReceiptTransactionEntity With {.TransactionType = ReceiptTransactionTypes.Payment, .PaymentTypeId = adjustment.PaymentTypeId,
                    .CashDrawerId = adjustment.CashDrawerId, .Reference = adjustment.Reference, .Amount = adjustment.Amount,
                    .TransactionDate = receipt.ReceiptDate.Value, .UserId = userId, .PoaId = original.PoaId})
            End If
            context.Receipts.Add(receipt)
            context.SaveChanges()
            adjustment.ReceiptId = receipt.ReceiptId
            adjustment.ReceiptNumber = receipt.ReceiptNumber
            adjustment.ReceiptDate = receipt.ReceiptDate
            adjustment.UserId = userId
            Return items
        End Using
    End Function

    Public Function GetAdjustmentReceipt(receiptId As Long) As AdjustmentReceipt
        Dim receipt = GetReceiptById(CInt(receiptId))
        If receipt Is Nothing Then Return Nothing
        Dim payment = receipt.Transactions.FirstOrDefault(Function(t) t.TransactionType = ReceiptTransactionTypes.Payment)
        Return New AdjustmentReceipt With {.ReceiptId = receipt.ReceiptId, .ReceiptNumber = receipt.ReceiptNumber, .Amount = receipt.Total,
            .OriginalReceiptId = receipt.OriginalReceiptId.GetValueOrDefault(), .ReceiptAdjustmentTypeId = receipt.ReceiptAdjustmentTypeId.GetValueOrDefault(),
            .OriginalReceiptNumber = If(receipt.OriginalReceiptId.HasValue, GetReceiptById(receipt.OriginalReceiptId.Value)?.ReceiptNumber, Nothing),
            .PaymentTypeId = payment?.PaymentTypeId, .CashDrawerId = payment?.CashDrawerId, .Reference = payment?.Reference,
            .ReceiptDate = receipt.ReceiptDate, .Notes = receipt.Notes, .UserId = receipt.UserId, .IsVoid = receipt.IsVoid}
    End Function

    ''' <summary>The sum that adjustments posted to revenue accounts in the period.</summary>
    Public Function GetAdjustmentTotal(criteria As TransactionCriteria) As Decimal
        Return _GetPostings(criteria).Where(Function(p) p.IsAdjustment).Sum(Function(p) p.Amount)
    End Function

    ''' <summary>The accounts that only adjustments posted to in the period, with what they posted.</summary>
    Public Function GetAccountsWithAdjustmentsOnlySummary(criteria As TransactionCriteria) As List(Of RevenueAccountAdjustmentReportItem)
        Dim accountNames As Dictionary(Of Integer, String)
        Using context = CreateContext()
            accountNames = context.Accounts.ToDictionary(Function(a) a.AccountId, Function(a) a.Name)
        End Using
        Return _GetPostings(criteria).GroupBy(Function(p) p.AccountId).Where(Function(g) g.All(Function(p) p.IsAdjustment)).
            Select(Function(g) New RevenueAccountAdjustmentReportItem With {.AccountId = g.Key, .AccountName = accountNames.GetValueOrDefault(g.Key),
                .AdjustmentTotal = g.Sum(Function(p) p.Amount)}).OrderBy(Function(i) i.AccountName).ToList()
    End Function

    Public Function GetVoidReceipt(receiptId As Integer) As AdjustmentReceipt
        Return GetAdjustmentReceipt(receiptId)
    End Function

    ''' <summary>Voids the adjustment receipt and its transactions, and notes the reason beside the event log.</summary>
    Public Sub VoidAdjustmentAndRelatedTransactions(args As VoidAdjustmentArgs)
        Using context = CreateContext()
            Dim receipt = context.Receipts.Include(Function(r) r.Transactions).FirstOrDefault(Function(r) r.ReceiptId = args.ReceiptId)
            If receipt Is Nothing Then Return
            receipt.IsVoid = True
            receipt.Transactions.ForEach(Sub(t) t.IsVoid = True)
            context.EventLogReceiptDetails.Add(New EventLogReceiptDetailsEntity With {.ReceiptId = receipt.ReceiptId, .ReceiptNumber = receipt.ReceiptNumber,
                .Amount = receipt.Total, .Details = $"Voided: {args.Reason}", .UserId = args.UserId, .Workstation = args.Workstation, .EventDateTime = Now})
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Prepaid Accounts "
    Public Function DoesPoaHaveReceipt(poaId As Integer) As Boolean
        Using context = CreateContext()
            Return context.Receipts.Any(Function(r) r.PoaId = poaId)
        End Using
    End Function

    Public Sub DeleteExistingPoaTransactions(poaId As Integer)
        Using context = CreateContext()
            context.ReceiptTransactions.Where(Function(t) t.PoaId = poaId).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Lists "
    Public Function GetActiveReportsCustomReceipts() As List(Of ReceiptReportComboBoxItem)
        Using context = CreateContext()
            Return context.ReportDefinitions.Where(Function(r) r.IsCustomReceipt AndAlso r.IsActive).OrderBy(Function(r) r.Name).
                Select(Function(r) New ReceiptReportComboBoxItem With {.Value = r.ReportDefinitionId, .Display = r.Name}).ToList()
        End Using
    End Function

    Public Function GetCustomFieldGroupsForDropDown(includeAdditionalItemFirst As Boolean, additionalItemText As String) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Return _WithInitialEntry(context.CustomFieldGroups.OrderBy(Function(g) g.Name).
                Select(Function(g) New StandardComboBoxItem With {.Value = g.CustomFieldGroupId, .Display = g.Name}).ToList(), includeAdditionalItemFirst, additionalItemText)
        End Using
    End Function

    Public Function GetSources() As List(Of SourceEntity)
        Using context = CreateContext()
            Return context.Sources.AsNoTracking().OrderBy(Function(s) s.Name).ToList()
        End Using
    End Function

    Public Function GetReturnMethods(sourceId As Integer) As List(Of ReturnMethodEntity)
        Using context = CreateContext()
            Return context.ReturnMethods.AsNoTracking().Where(Function(m) m.SourceId = sourceId).OrderBy(Function(m) m.Name).ToList()
        End Using
    End Function

    Public Function GetReturnMethodPrintReturn(sourceName As String, returnMethodName As String) As Boolean
        Using context = CreateContext()
            Return (From m In context.ReturnMethods Join s In context.Sources On s.SourceId Equals m.SourceId
                    Where s.Name = sourceName AndAlso m.Name = returnMethodName Select m.PrintReturn).FirstOrDefault()
        End Using
    End Function
#End Region
#Region " Private Methods "
    Private Shared Function _NextReceiptNumber(context As DocuProContext) As String
        Return context.Database.SqlQueryRaw(Of Long)("SELECT nextval('receipt_number_seq') AS ""Value""").Single().ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub _DeleteItemRows(context As DocuProContext, itemIds As List(Of Integer))
        context.ReceiptInputs.Where(Function(i) itemIds.Contains(i.ReceiptItemId)).ExecuteDelete()
        context.ReceiptItemFees.Where(Function(f) itemIds.Contains(f.ReceiptItemId)).ExecuteDelete()
        context.ReceiptItemReturnTos.Where(Function(r) itemIds.Contains(r.ReceiptItemId)).ExecuteDelete()
        context.ReceiptItems.Where(Function(i) itemIds.Contains(i.ReceiptItemId)).ExecuteDelete()
    End Sub

    ''' <summary>Revenue postings that are not void, in the criteria's period and of its user.</summary>
    Private Function _GetPostings(criteria As TransactionCriteria) As List(Of (AccountId As Integer, Amount As Decimal, IsAdjustment As Boolean))
        Using context = CreateContext()
            Dim query = From t In context.ReceiptTransactions Join r In context.Receipts On r.ReceiptId Equals t.ReceiptId
                        Where t.TransactionType = ReceiptTransactionTypes.Revenue AndAlso Not t.IsVoid AndAlso t.AccountId.HasValue
                        Select t, r.ReceiptType
            If criteria.StartDate.HasValue Then
                Dim startDate As DateTime = criteria.StartDate.Value
                query = query.Where(Function(x) x.t.TransactionDate >= startDate)
            End If
            If criteria.EndDate.HasValue Then
                Dim endDate As DateTime = criteria.EndDate.Value
                query = query.Where(Function(x) x.t.TransactionDate <= endDate)
            End If
            If criteria.UserId.HasValue Then
                Dim userId As Integer = criteria.UserId.Value
                query = query.Where(Function(x) x.t.UserId = userId)
            End If
            Return query.Select(Function(x) New With {.AccountId = x.t.AccountId.Value, x.t.Amount, x.ReceiptType}).AsEnumerable().
                Select(Function(x) (x.AccountId, x.Amount, x.ReceiptType = ReceiptTypes.Adjustment)).ToList()
        End Using
    End Function

    Private Shared Function _ValidateName(name As String, otherNames As IQueryable(Of String), what As String) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        If String.IsNullOrWhiteSpace(name) Then
            items.Add(New ValidationItem("Name", "The name is required."))
        Else
            Dim lowerName As String = name.Trim().ToLowerInvariant()
            If otherNames.Any(Function(n) n.ToLower() = lowerName) Then items.Add(New ValidationItem("Name", $"Another {what} is named {name.Trim()}."))
        End If
        Return items
    End Function

    Private Shared Function _ValidateFeeItem(context As DocuProContext, feeItem As FeeItem, checkStructure As Boolean) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        If String.IsNullOrWhiteSpace(feeItem.Description) Then items.Add(New ValidationItem("Description", "The description is required."))
        If checkStructure AndAlso Not context.FeeStructures.Any(Function(f) f.FeeStructureId = feeItem.FeeStructureId) Then
            items.Add(New ValidationItem("FeeStructureId", "The fee structure does not exist."))
        End If
        If String.IsNullOrWhiteSpace(feeItem.Formula) Then
            items.Add(New ValidationItem("Formula", "The formula is required."))
            Return items
        End If
        Dim knownCodes = context.FeeInputs.Select(Function(f) f.Code).ToList()
        Dim unknown = _FormulaCodes(feeItem.Formula).Where(Function(c) Not knownCodes.Contains(c)).ToList()
        If unknown.Count > 0 Then
            items.Add(New ValidationItem("Formula", $"The formula uses unknown fee input codes: {String.Join(", ", unknown)}."))
        Else
            Try
                _EvaluateFormula(feeItem.Formula, knownCodes.ToDictionary(Function(c) c, Function(c) "1"))
            Catch ex As Exception When TypeOf ex Is EvaluateException OrElse TypeOf ex Is SyntaxErrorException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                items.Add(New ValidationItem("Formula", "The formula cannot be worked out."))
            End Try
        End If
        Return items
    End Function

    ''' <summary>The fee input codes that a formula names, upper case.</summary>
    Private Shared Function _FormulaCodes(formula As String) As List(Of String)
        Return _codeToken.Matches(If(formula, String.Empty)).Select(Function(m) m.Value.ToUpperInvariant()).Distinct().ToList()
    End Function

    ''' <summary>Works out a formula with each code replaced by its input value (0 when none is given).</summary>
    Private Shared Function _EvaluateFormula(formula As String, values As Dictionary(Of String, String)) As Decimal
        If String.IsNullOrWhiteSpace(formula) Then Return 0
        Dim expression As String = _codeToken.Replace(formula, Function(m)
                                                                   Dim number As Decimal
                                                                   Decimal.TryParse(values.GetValueOrDefault(m.Value.ToUpperInvariant()), NumberStyles.Number, CultureInfo.InvariantCulture, number)
                                                                   Return number.ToString(CultureInfo.InvariantCulture)
                                                               End Function)
        Return Math.Round(Convert.ToDecimal(New DataTable().Compute(expression, Nothing), CultureInfo.InvariantCulture), 2)
    End Function

    Private Shared Function _WithInitialEntry(items As List(Of StandardComboBoxItem), include As Boolean, text As String) As List(Of StandardComboBoxItem)
        If include Then items.Insert(0, New StandardComboBoxItem(0, If(text, String.Empty)))
        Return items
    End Function
#End Region
End Class
