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

''' <summary>Receipts, the fee setup that prices them, payment types, cash drawers and adjustments.</summary>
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
    ' Fee formulas are arithmetic over numbers and one-letter fee input codes; P counts pages.
    Private Const _pagesCode As String = "P"
    ''' <summary>
    ''' A token is a letter or underscore followed by word characters, so "PX" is one code, not P
    ''' followed by X. The regex is shared and built once.
    ''' </summary>
    Private Shared ReadOnly _codeToken As New Regex("[A-Za-z_]\w*")
#End Region
#Region " Receipts "
    Public Function GetReceiptById(receiptId As Integer) As ReceiptEntity
        ' The receipt comes with its items, their inputs and its transactions, all detached. The
        ' items' fees are not loaded.
        Return _Read(Function(c) c.Receipts.AsNoTracking().Include(Function(r) r.Items).ThenInclude(Function(i) i.Inputs).
            Include(Function(r) r.Transactions).FirstOrDefault(Function(r) r.ReceiptId = receiptId))
    End Function

    ' Items are priced by their fee structure's active fee items; each fee posts to its fee item's account anew on each save.
    Public Sub UpdateReceipt(ByRef receipt As ReceiptEntity)
        Using context = CreateContext()
            ' The number, the deletes and the save commit together. Leaving the Using blocks
            ' without Commit rolls them back, but a sequence number already taken is not returned.
            Using transaction = context.Database.BeginTransaction()
                ' Only a blank number draws the next value from receipt_number_seq.
                If String.IsNullOrWhiteSpace(receipt.ReceiptNumber) Then receipt.ReceiptNumber = _NextReceiptNumber(context)
                If Not receipt.ReceiptDate.HasValue Then receipt.ReceiptDate = Now
                ' Transactions that carry a FeeItemId are the revenue postings rebuilt below.
                ' Removing them first keeps them from doubling, while payments and other
                ' transactions stay.
                receipt.Transactions.RemoveAll(Function(t) t.FeeItemId.HasValue)
                For Each item In receipt.Items
                    ' Zeroed ids make the Update below insert these rows anew, matching
                    ' _DeleteContents, which removes the old ones.
                    item.Inputs.ForEach(Sub(i) i.ReceiptInputId = 0)
                    item.Fees.ForEach(Sub(f) f.ReceiptItemFeeId = 0)
                    ' An item with no fee structure keeps its fees and its own Amount unchanged.
                    If Not item.FeeStructureId.HasValue Then Continue For
                    Dim structureId As Integer = item.FeeStructureId.Value
                    ' Codes are keyed in upper case, and the last input wins. Inputs p = 3 and P =
                    ' 5 give "P" = "5".
                    Dim values = item.Inputs.GroupBy(Function(i) i.FeeInputCode.ToUpperInvariant()).ToDictionary(Function(g) g.Key, Function(g) g.Last().Value)
                    item.Fees.Clear()
                    ' ToList runs the query before the loop adds to the item. Fees come in
                    ' SortOrder.
                    For Each feeItem In context.FeeItems.Where(Function(f) f.FeeStructureId = structureId AndAlso f.IsActive).OrderBy(Function(f) f.SortOrder).ToList()
                        Dim amount As Decimal = _EvaluateFormula(feeItem.Formula, values)
                        item.Fees.Add(New FeeItemAsReceiptItem With {.FeeItemId = feeItem.FeeItemId, .Description = feeItem.Description, .Amount = amount})
                        ' A fee of 0 or one with no account is still listed on the item, but it
                        ' posts no revenue. Each posting carries the receipt's PoaId.
                        If feeItem.AccountId.HasValue AndAlso amount <> 0 Then receipt.Transactions.Add(New ReceiptTransactionEntity With {
                            .TransactionType = ReceiptTransactionTypes.Revenue, .AccountId = feeItem.AccountId, .FeeItemId = feeItem.FeeItemId, .PoaId = receipt.PoaId, .Amount = amount})
                    Next
                    ' The item's Amount is the sum of its already rounded fees.
                    item.Amount = item.Fees.Sum(Function(f) f.Amount)
                Next
                ' The total includes items without a fee structure at their own Amount.
                receipt.Total = receipt.Items.Sum(Function(i) i.Amount)
                For Each receiptTransaction In receipt.Transactions
                    ' Every transaction is written as a new row. A TransactionDate left at the
                    ' default date takes the receipt date, and a UserId of 0 takes the receipt's
                    ' user.
                    receiptTransaction.ReceiptTransactionId = 0
                    If receiptTransaction.TransactionDate = Nothing Then receiptTransaction.TransactionDate = receipt.ReceiptDate.Value
                    If receiptTransaction.UserId = 0 Then receiptTransaction.UserId = receipt.UserId
                Next
                ' Items keep their ids (return-tos hang on them); the rest of a saved receipt is written anew.
                _DeleteContents(context, receipt.ReceiptId, receipt.Items.Select(Function(i) i.ReceiptItemId).ToList())
                ' A receipt with id 0 is added with its whole graph. Otherwise it and its items
                ' with ids are updated, and the rows with id 0 are inserted.
                context.Receipts.Update(receipt)
                context.SaveChanges()
                transaction.Commit()
            End Using
        End Using
    End Sub

    Public Function GetIdByNumber(receiptNumber As String) As Integer
        ' The result is 0 when no receipt has that number.
        Return _Read(Function(c) c.Receipts.Where(Function(r) r.ReceiptNumber = receiptNumber).Select(Function(r) r.ReceiptId).FirstOrDefault())
    End Function

    Public Sub DeleteReceipt(receiptId As Integer, reverseAutoNumber As Boolean)
        Using context = CreateContext()
            Dim number As Long
            ' The number is read before the receipt is gone. A number that is not numeric never
            ' touches the sequence.
            Dim isNumber As Boolean = Long.TryParse(context.Receipts.Where(Function(r) r.ReceiptId = receiptId).Select(Function(r) r.ReceiptNumber).FirstOrDefault(), number)
            ' RemoveReceipt works through its own context.
            RemoveReceipt(receiptId)
            ' The sequence is set back only when the deleted number is the sequence's last value.
            ' setval with false makes the next nextval hand out that number again; for example,
            ' deleting receipt 1042 when last_value is 1042 lets the next receipt be 1042.
            If reverseAutoNumber AndAlso isNumber AndAlso number = context.Database.SqlQueryRaw(Of Long)("SELECT last_value AS ""Value"" FROM receipt_number_seq").Single() Then
                ' Single makes the query run; its result is not used.
                context.Database.SqlQuery(Of Long)($"SELECT setval('receipt_number_seq', {number}, false) AS ""Value""").Single()
            End If
        End Using
    End Sub

    Public Sub RemoveReceipt(receiptID As Integer)
        Using context = CreateContext()
            ' An empty kept list removes every item, input, fee, return-to and transaction of the
            ' receipt before the receipt row itself.
            _DeleteContents(context, receiptID, New List(Of Integer))
            context.Receipts.Where(Function(r) r.ReceiptId = receiptID).ExecuteDelete()
        End Using
    End Sub

    Public Function GetReceiptTypes(includeBlankEntryFirst As Boolean) As List(Of String)
        ' The enum names follow the order of their values, with an empty first entry when asked
        ' for.
        Return If(includeBlankEntryFirst, {String.Empty}, {}).Concat([Enum].GetNames(GetType(ReceiptTypes))).ToList()
    End Function

    Public Sub AddEventLogReceiptDetail(receiptEvent As EventLogReceiptDetailsEntity)
        ' A default date is taken as unset and stamped with the local time.
        If receiptEvent.EventDateTime = Nothing Then receiptEvent.EventDateTime = Now
        ' isNew is True, so the detail is always inserted.
        _Save(receiptEvent, True, Nothing)
    End Sub
#End Region
#Region " Receipt Contents "
    Public Function GetReceiptTransactionsInfo(receiptId As Integer) As List(Of VoidTransactionInfo)
        ' Description is the payment type's name when the transaction has one, and otherwise its
        ' account's name.
        Return _Read(Function(c) c.ReceiptTransactions.Where(Function(t) t.ReceiptId = receiptId).OrderBy(Function(t) t.ReceiptTransactionId).Select(Function(t) New VoidTransactionInfo With {
            .ReceiptTransactionId = t.ReceiptTransactionId, .TransactionType = t.TransactionType, .Amount = t.Amount, .IsVoid = t.IsVoid,
            .Description = If(c.PaymentTypes.Where(Function(p) p.PaymentTypeId = t.PaymentTypeId).Select(Function(p) p.Name).FirstOrDefault(),
                              c.Accounts.Where(Function(a) a.AccountId = t.AccountId).Select(Function(a) a.Name).FirstOrDefault())}).ToList())
    End Function

    Public Function GetSupportReceiptDetails(receiptId As Long) As SupportReceiptDetailsGridItem
        ' The result is Nothing when no receipt has the id. UserName is Nothing when no user
        ' matches.
        Return _Read(Function(c) c.Receipts.Where(Function(r) r.ReceiptId = receiptId).Select(Function(r) New SupportReceiptDetailsGridItem With {
            .ReceiptId = r.ReceiptId, .ReceiptNumber = r.ReceiptNumber, .ReceiptType = r.ReceiptType, .ReceiptDate = r.ReceiptDate, .Total = r.Total, .IsVoid = r.IsVoid,
            .UserName = c.Users.Where(Function(u) u.UserId = r.UserId).Select(Function(u) u.UserName).FirstOrDefault()}).FirstOrDefault())
    End Function

    Public Function GetSupportTransactionItemsForReceipt(receiptId As Long) As List(Of ReceiptTransactionEntity)
        Return _Read(Function(c) c.ReceiptTransactions.AsNoTracking().Where(Function(t) t.ReceiptId = receiptId).OrderBy(Function(t) t.ReceiptTransactionId).ToList())
    End Function

    Public Function GetSupportReceiptItemsForReceipt(receiptId As Long) As List(Of ReceiptItemEntity)
        Return _Read(Function(c) c.ReceiptItems.AsNoTracking().Include(Function(i) i.Inputs).Where(Function(i) i.ReceiptId = receiptId).OrderBy(Function(i) i.ReceiptItemId).ToList())
    End Function

    Public Function GetFeeItemsToBeViewedAsReceiptLineItems(receiptId As Integer) As List(Of FeeItemAsReceiptItem)
        ' These are the fees of every item on the receipt, in item order and then in the order
        ' they were saved.
        Return _Read(Function(c) c.ReceiptItemFees.AsNoTracking().Where(Function(f) c.ReceiptItems.Any(Function(i) i.ReceiptItemId = f.ReceiptItemId AndAlso i.ReceiptId = receiptId)).
            OrderBy(Function(f) f.ReceiptItemId).ThenBy(Function(f) f.ReceiptItemFeeId).ToList())
    End Function

    Public Function GetReceiptReportFeeItems(receiptID As Integer) As List(Of ReceiptFeeItemBreakdown)
        ' Grouping by description happens in memory, so lines with the same description merge even
        ' across fee items. Two items with "Recording" at 10 and 12 give one row with Count 2 and
        ' Amount 22.
        Return GetFeeItemsToBeViewedAsReceiptLineItems(receiptID).GroupBy(Function(f) f.Description).
            Select(Function(g) New ReceiptFeeItemBreakdown With {.Description = g.Key, .Count = g.Count(), .Amount = g.Sum(Function(f) f.Amount)}).ToList()
    End Function

    Public Function GetFeeItemIDsUsedForReceiptItem(receiptItemID As Integer) As List(Of Integer)
        ' Each fee item id is listed once, in ascending order.
        Return _Read(Function(c) c.ReceiptItemFees.Where(Function(f) f.ReceiptItemId = receiptItemID).Select(Function(f) f.FeeItemId).Distinct().OrderBy(Function(id) id).ToList())
    End Function

    Public Function GetFeeInputsForReceipt(receiptItemId As Long) As List(Of ReceiptInputEntity)
        ' Inputs are ordered by code.
        Return _Read(Function(c) c.ReceiptInputs.AsNoTracking().Where(Function(i) i.ReceiptItemId = receiptItemId).OrderBy(Function(i) i.FeeInputCode).ToList())
    End Function

    Public Function GetFeeInputValue(receiptItemId As Integer, code As String) As String
        ' The code matches regardless of case, and the result is an empty string when the item has
        ' no such input.
        Return If(GetFeeInputsForReceipt(receiptItemId).FirstOrDefault(Function(i) String.Equals(i.FeeInputCode, code, StringComparison.OrdinalIgnoreCase))?.Value, String.Empty)
    End Function
#End Region
#Region " Fee Structures "
    Public Function SaveFeeStructure(feeStructure As FeeStructure, doValidation As Boolean) As List(Of ValidationItem)
        ' With validation on, the name must be unique regardless of case and every fee item's
        ' formula must work out. Any problem stops the save. A structure with id 0 is added
        ' together with its fee items.
        Return _Save(feeStructure, feeStructure.FeeStructureId = 0, If(doValidation, _ValidateName(feeStructure.Name, Function(c) c.FeeStructures.
            Where(Function(f) f.FeeStructureId <> feeStructure.FeeStructureId).Select(Function(f) f.Name)).Concat(feeStructure.FeeItems.SelectMany(AddressOf _ValidateFeeItem)).ToList(), Nothing))
    End Function

    Public Function GetFeeStructures() As List(Of FeeStructure)
        ' The filtered Include orders each structure's fee items by SortOrder.
        Return _Read(Function(c) c.FeeStructures.AsNoTracking().Include(Function(f) f.FeeItems.OrderBy(Function(i) i.SortOrder)).OrderBy(Function(f) f.Name).ToList())
    End Function

    Public Function GetFeeStructuresForDropDown(includeAdditionalItemFirst As Boolean, additionalItemText As String) As List(Of StandardComboBoxItem)
        ' _Items puts the optional extra entry first with value 0.
        Return _Items(Function(c) c.FeeStructures.Where(Function(f) f.IsActive).OrderBy(Function(f) f.Name).
            Select(Function(f) New StandardComboBoxItem With {.Value = f.FeeStructureId, .Display = f.Name}), includeAdditionalItemFirst, additionalItemText)
    End Function

    Public Function DeleteFeeStructure(feeStructureId As Integer) As DeleteModelThatCanBeMadeInactiveResult
        ' A structure used by any receipt item is only made inactive and keeps its fee items.
        ' Otherwise its fee items are deleted at once, before the structure is removed.
        Return _DeleteOrMakeInactive(Of FeeStructure)(feeStructureId, Function(c) c.ReceiptItems.Any(Function(i) i.FeeStructureId = feeStructureId),
            Sub(f) f.IsActive = False, "fee structure is used by receipts", Sub(c) c.FeeItems.Where(Function(f) f.FeeStructureId = feeStructureId).ExecuteDelete())
    End Function

    Public Function DoesFeeStructureRequirePagesInput(feeStructureId As Integer) As Boolean
        ' The formulas are read in memory and split into whole codes, so "2 * P" needs pages while
        ' "PX" does not.
        Return _Read(Function(c) c.FeeItems.Where(Function(f) f.FeeStructureId = feeStructureId AndAlso f.IsActive).Select(Function(f) f.Formula).ToList()).
            Any(Function(formula) _FormulaCodes(formula).Contains(_pagesCode))
    End Function

    Public Function GetMatchingFeeStructures(feeStructureNamesToFind As List(Of String)) As List(Of String)
        Dim existing = _Read(Function(c) c.FeeStructures.Select(Function(f) f.Name.ToUpper()).ToList())
        ' Existing names are upper-cased in the database and the requested ones in memory. Each
        ' requested name that exists comes back as given, without trimming.
        Return feeStructureNamesToFind.Where(Function(n) existing.Contains(n.ToUpperInvariant())).ToList()
    End Function

    Public Function GetCustomFieldsForSelection(includeBlankFirst As Boolean) As List(Of StandardComboBoxItem)
        Return _Items(Function(c) c.CustomFields.OrderBy(Function(f) f.Name).Select(Function(f) New StandardComboBoxItem With {.Value = f.CustomFieldId, .Display = f.Name}),
                      includeBlankFirst, String.Empty)
    End Function
#End Region
#Region " Fee Inputs "
    Public Function SaveFeeInput(ByRef feeInput As FeeInput, doValidation As Boolean) As List(Of ValidationItem)
        ' The code is trimmed and upper-cased before anything else, so it is saved that way even
        ' when validation is off. The id is copied so the query below captures a plain value.
        Dim code As String = If(feeInput.Code, String.Empty).Trim().ToUpperInvariant(), feeInputId As Integer = feeInput.FeeInputId
        feeInput.Code = code
        ' ^[A-Z]$ allows exactly one ASCII letter. The uniqueness query runs only when the code
        ' passes that test, and with validation off neither test runs.
        Dim isBad As Boolean = doValidation AndAlso (Not Regex.IsMatch(code, "^[A-Z]$") OrElse _Read(Function(c) c.FeeInputs.Any(Function(f) f.Code = code AndAlso f.FeeInputId <> feeInputId)))
        Return _Save(feeInput, feeInputId = 0, _Problem("Code", If(isBad, "The code must be one letter that no other fee input has.", Nothing)))
    End Function

    Public Function GetFeeInputs() As List(Of FeeInput)
        Return _Read(Function(c) c.FeeInputs.AsNoTracking().OrderBy(Function(f) f.Code).ToList())
    End Function

    Public Function GetFeeInputEntity(feeInputId As Integer) As FeeInputEntity
        Return _Read(Function(c) c.FeeInputs.Where(Function(f) f.FeeInputId = feeInputId).Select(Function(f) New FeeInputEntity With {
            .FeeInputId = f.FeeInputId, .Code = f.Code, .Name = f.Name, .CustomFieldId = f.CustomFieldId}).FirstOrDefault())
    End Function

    Public Function DeleteFeeInput(feeInputId As Integer, feeInputCode As String) As List(Of ValidationItem)
        Dim code As String = feeInputCode.Trim().ToUpperInvariant()
        ' Every fee item is checked, active or not, in every structure. Codes are matched whole,
        ' as in _FormulaCodes.
        If _Read(Function(c) c.FeeItems.Select(Function(f) f.Formula).ToList()).Any(Function(f) _FormulaCodes(f).Contains(code)) Then Return _Problem("Code", $"The fee input {code} is used by a fee item.")
        ' The input is deleted by id, and the count that ExecuteDelete returns is not used.
        _Read(Function(c) c.FeeInputs.Where(Function(f) f.FeeInputId = feeInputId).ExecuteDelete())
        Return New List(Of ValidationItem)
    End Function

    Public Function ConvertFeeInputCodeToName(feeInputCode As Char) As String
        ' Every fee input is loaded on each call. The code matches regardless of case, and an
        ' empty string comes back when no input has it.
        Return If(GetFeeInputs().FirstOrDefault(Function(f) f.Code = Char.ToUpperInvariant(feeInputCode).ToString())?.Name, String.Empty)
    End Function
#End Region
#Region " Fee Items "
    Public Function SaveFeeItem(feeItem As FeeItem, doValidation As Boolean) As List(Of ValidationItem)
        ' With validation on, the formula must use only known codes and must work out.
        Return _Save(feeItem, feeItem.FeeItemId = 0, If(doValidation, _ValidateFeeItem(feeItem), Nothing))
    End Function

    Public Function ValidateFeeItem(feeItem As FeeItem) As List(Of ValidationItem)
        Return _ValidateFeeItem(feeItem)
    End Function

    Public Sub UpdateFeeItemActiveStatus(feeItemId As Integer, isActive As Boolean)
        ' One UPDATE statement sets the flag without loading the row. An unknown id changes
        ' nothing.
        _Read(Function(c) c.FeeItems.Where(Function(f) f.FeeItemId = feeItemId).ExecuteUpdate(Sub(s) s.SetProperty(Function(f) f.IsActive, isActive)))
    End Sub
#End Region
#Region " Fee Setup Export And Import "
    Public Function GetFeeInputsForExport(feeStructureIds As List(Of Integer)) As List(Of FeeInputExport)
        ' The codes come from the formulas of every fee item of the chosen structures, including
        ' inactive ones. Only codes that exist as fee inputs are exported.
        Dim codes = GetFeeStructuresForExport(feeStructureIds).SelectMany(Function(f) f.FeeItems).SelectMany(Function(i) _FormulaCodes(i.Formula)).ToList()
        Return GetFeeInputs().Where(Function(f) codes.Contains(f.Code)).Select(Function(f) New FeeInputExport With {.Code = f.Code, .Name = f.Name}).ToList()
    End Function

    Public Function GetFeeStructuresForExport(feeStructureIds As List(Of Integer)) As List(Of FeeStructureEntity)
        ' Every structure is loaded and then filtered in memory. The fee items are the loaded
        ' objects, already in SortOrder.
        Return GetFeeStructures().Where(Function(f) feeStructureIds.Contains(f.FeeStructureId)).Select(Function(f) New FeeStructureEntity With {
            .FeeStructureId = f.FeeStructureId, .Name = f.Name, .IsActive = f.IsActive, .FeeItems = f.FeeItems}).ToList()
    End Function

    Public Function GetUnmatchedFeeInputs(feeInputCodesToCheck As List(Of String)) As List(Of String)
        Dim codes = GetFeeInputs().Select(Function(f) f.Code).ToList()
        ' Requested codes are compared in upper case, and the unmatched ones come back as given.
        Return feeInputCodesToCheck.Where(Function(c) Not codes.Contains(c.ToUpperInvariant())).ToList()
    End Function

    Public Sub AddMissingFeeInputsFromFeeStructureImport(feeInputsToAdd As List(Of FeeInputExport))
        Dim missing = GetUnmatchedFeeInputs(feeInputsToAdd.Select(Function(f) f.Code).ToList())
        For Each feeInput In feeInputsToAdd.Where(Function(f) missing.Contains(f.Code))
            ' Each missing input is saved in its own context, without validation.
            _Save(New FeeInput With {.Code = feeInput.Code.ToUpperInvariant(), .Name = feeInput.Name}, True, Nothing)
        Next
    End Sub

    ' An account that this office lacks is left off.
    Public Sub AddFeeStructureEntities(feeStructureEntities As List(Of FeeStructureEntity))
        ' Account ids are read as Integer? so the fee items' nullable AccountId can be looked up
        ' directly.
        Dim accountIds = _Read(Function(c) c.Accounts.Select(Function(a) CType(a.AccountId, Integer?)).ToList())
        For Each imported In feeStructureEntities
            ' New objects carry no ids, so the structure and its fee items are inserted with fresh
            ' keys. The name is not checked against existing structures.
            _Save(New FeeStructure With {.Name = imported.Name, .IsActive = imported.IsActive,
                .FeeItems = imported.FeeItems.Select(Function(i) New FeeItem With {.Description = i.Description, .Formula = i.Formula, .SortOrder = i.SortOrder,
                    .IsActive = i.IsActive, .AccountId = If(accountIds.Contains(i.AccountId), i.AccountId, Nothing)}).ToList()}, True, Nothing)
        Next
    End Sub
#End Region
#Region " Payment Types "
    Public Function SavePaymentType(paymentType As PaymentType, doValidation As Boolean) As List(Of ValidationItem)
        ' The name must be non-blank and unique regardless of case, leaving out this payment type
        ' itself.
        Return _Save(paymentType, paymentType.PaymentTypeId = 0, If(doValidation, _ValidateName(paymentType.Name,
            Function(c) c.PaymentTypes.Where(Function(p) p.PaymentTypeId <> paymentType.PaymentTypeId).Select(Function(p) p.Name)), Nothing))
    End Function

    Public Function GetPaymentTypes(criteria As PaymentTypeCriteria) As List(Of PaymentType)
        ' IncludeInactive widens the list to inactive types, and OnlyIncludeFlaggedAsRefund
        ' narrows it to refund types.
        Return _Read(Function(c) c.PaymentTypes.AsNoTracking().Where(Function(p) (criteria.IncludeInactive OrElse p.IsActive) AndAlso
            (Not criteria.OnlyIncludeFlaggedAsRefund OrElse p.IsRefund)).OrderBy(Function(p) p.Name).ToList())
    End Function

    Public Function GetPaymentTypesForSelection(criteria As PaymentTypeCriteria) As List(Of StandardComboBoxItem)
        ' GetPaymentTypes runs its own query. AsQueryable only wraps that list so _Items can take
        ' it.
        Return _Items(Function(c) GetPaymentTypes(criteria).Select(Function(p) New StandardComboBoxItem(p.PaymentTypeId, p.Name)).AsQueryable(), criteria.IncludeInitialEntry, criteria.InitialEntryText)
    End Function

    Public Function DeletePaymentType(paymentTypeID As Integer) As List(Of ValidationItem)
        Using context = CreateContext()
            ' Use by a transaction or an adjustment type refuses the delete. Unlike cash drawers,
            ' a payment type is not made inactive.
            If context.ReceiptTransactions.Any(Function(t) t.PaymentTypeId = paymentTypeID) OrElse context.ReceiptAdjustmentTypes.Any(Function(a) a.PaymentTypeId = paymentTypeID) Then
                Return _Problem("PaymentTypeId", "The payment type is in use and cannot be deleted.")
            End If
            context.PaymentTypes.Where(Function(p) p.PaymentTypeId = paymentTypeID).ExecuteDelete()
            Return New List(Of ValidationItem)
        End Using
    End Function

    Public Function GetCashPaymentTypeID() As Integer
        ' The lowest-numbered cash payment type is used, and 0 means there is none.
        Return _Read(Function(c) c.PaymentTypes.Where(Function(p) p.IsCash).OrderBy(Function(p) p.PaymentTypeId).Select(Function(p) p.PaymentTypeId).FirstOrDefault())
    End Function

    Public Function IsReferenceRequiredForPaymentType(paymentTypeId As Integer) As Boolean
        ' An unknown id gives False.
        Return _Read(Function(c) c.PaymentTypes.Any(Function(p) p.PaymentTypeId = paymentTypeId AndAlso p.IsReferenceRequired))
    End Function
#End Region
#Region " Cash Drawers "
    Public Function SaveCashDrawer(cashDrawer As CashDrawer, doValidation As Boolean) As List(Of ValidationItem)
        ' The name must be non-blank and unique regardless of case, leaving out this drawer
        ' itself.
        Return _Save(cashDrawer, cashDrawer.CashDrawerId = 0, If(doValidation, _ValidateName(cashDrawer.Name,
            Function(c) c.CashDrawers.Where(Function(d) d.CashDrawerId <> cashDrawer.CashDrawerId).Select(Function(d) d.Name)), Nothing))
    End Function

    Public Function GetCashDrawers(criteria As CashDrawerCriteria) As List(Of CashDrawer)
        Return _Read(Function(c) c.CashDrawers.AsNoTracking().Where(Function(d) criteria.IncludeInactive OrElse d.IsActive).OrderBy(Function(d) d.Name).ToList())
    End Function

    Public Function GetCashDrawersForSelection(criteria As CashDrawerCriteria) As List(Of StandardComboBoxItem)
        ' The list is built in memory and passed through _Items for the optional first entry.
        Return _Items(Function(c) GetCashDrawers(criteria).Select(Function(d) New StandardComboBoxItem(d.CashDrawerId, d.Name)).AsQueryable(), criteria.IncludeInitialEntry, criteria.InitialEntryText)
    End Function

    Public Function DeleteCashDrawer(cashDrawerId As Integer) As DeleteModelThatCanBeMadeInactiveResult
        ' A drawer with any transaction is made inactive instead of deleted.
        Return _DeleteOrMakeInactive(Of CashDrawer)(cashDrawerId, Function(c) c.ReceiptTransactions.Any(Function(t) t.CashDrawerId = cashDrawerId),
            Sub(d) d.IsActive = False, "cash drawer has transactions", Nothing)
    End Function
#End Region
#Region " Adjustment Types "
    Public Function SaveReceiptAdjustmentType(receiptAdjustmentType As ReceiptAdjustmentType, doValidation As Boolean) As List(Of ValidationItem)
        Dim id As Integer = receiptAdjustmentType.ReceiptAdjustmentTypeId
        Return _Save(receiptAdjustmentType, id = 0, If(doValidation, _ValidateName(receiptAdjustmentType.Name,
            Function(c) c.ReceiptAdjustmentTypes.Where(Function(a) a.ReceiptAdjustmentTypeId <> id).Select(Function(a) a.Name)), Nothing))
    End Function

    Public Function GetReceiptAdjustmentTypes(criteria As ReceiptAdjustmentTypeCriteria) As List(Of ReceiptAdjustmentType)
        ' A Nothing criteria lists only active types.
        Dim includeInactive As Boolean = If(criteria?.IncludeInactive, False)
        Return _Read(Function(c) c.ReceiptAdjustmentTypes.AsNoTracking().Where(Function(a) includeInactive OrElse a.IsActive).OrderBy(Function(a) a.Name).ToList())
    End Function

    Public Function GetReceiptAdjustmentTypesForSelection(criteria As ReceiptAdjustmentTypeCriteria) As List(Of StandardComboBoxItem)
        Return _Items(Function(c) GetReceiptAdjustmentTypes(criteria).Select(Function(a) New StandardComboBoxItem(a.ReceiptAdjustmentTypeId, a.Name)).AsQueryable(),
                      criteria.IncludeInitialEntry, criteria.InitialEntryText)
    End Function

    Public Sub DeleteReceiptAdjustmentType(receiptAdjustmentTypeID As Integer)
        ' The delete-or-inactivate result is not returned to the caller.
        _DeleteOrMakeInactive(Of ReceiptAdjustmentType)(receiptAdjustmentTypeID, Function(c) c.Receipts.Any(Function(r) r.ReceiptAdjustmentTypeId = receiptAdjustmentTypeID),
            Sub(a) a.IsActive = False, "adjustment type is used by receipts", Nothing)
    End Sub

    Public Function IsRevenueAccountSetupForAdjustmentType(adjustmentTypeId As Integer) As Boolean
        ' An unknown id gives False.
        Return _Read(Function(c) c.ReceiptAdjustmentTypes.Any(Function(a) a.ReceiptAdjustmentTypeId = adjustmentTypeId AndAlso a.AccountId.HasValue))
    End Function
#End Region
#Region " Adjustments And Voids "
    ' An adjustment is a receipt of its own: Amount posts to the type's account and, with a payment type, goes into (negative: out of) the cash drawer.
    Public Function SaveReceiptAdjustment(adjustment As AdjustmentReceipt, userId As Integer, workstation As String) As List(Of ValidationItem)
        ' Every check runs before returning, so the caller sees all the problems at once.
        Dim items As New List(Of ValidationItem)
        Dim original = GetReceiptById(adjustment.OriginalReceiptId)
        If original Is Nothing OrElse original.IsVoid Then items.Add(New ValidationItem("OriginalReceiptId", "The receipt to adjust does not exist or is void."))
        ' Find gives Nothing for an unknown id, and the next check treats that like a type with no
        ' account.
        Dim adjustmentType = _Read(Function(c) c.ReceiptAdjustmentTypes.Find(adjustment.ReceiptAdjustmentTypeId))
        If adjustmentType?.AccountId Is Nothing Then items.Add(New ValidationItem("ReceiptAdjustmentTypeId", "An adjustment type with a revenue account is required."))
        If adjustment.PaymentTypeId.HasValue AndAlso Not adjustment.CashDrawerId.HasValue Then items.Add(New ValidationItem("CashDrawerId", "The cash drawer is required with a payment type."))
        If items.Count > 0 Then Return items
        ' This point is reached only when the original receipt and the type both exist. The
        ' customer and prepaid account come from the original. A blank number and a missing date
        ' are filled by UpdateReceipt.
        Dim receipt As New ReceiptEntity With {.ReceiptType = ReceiptTypes.Adjustment, .ReceiptDate = adjustment.ReceiptDate, .UserId = userId, .Workstation = workstation,
            .OriginalReceiptId = original.ReceiptId, .ReceiptAdjustmentTypeId = adjustmentType.ReceiptAdjustmentTypeId, .CustomerId = original.CustomerId, .PoaId = original.PoaId}
        ' The item has no fee structure, so UpdateReceipt keeps its Amount, and that amount is the
        ' receipt's total.
        receipt.Items.Add(New ReceiptItemEntity With {.Description = adjustmentType.Name, .Amount = adjustment.Amount})
        ' This posting has no FeeItemId, so UpdateReceipt keeps it. With Amount -25 and a payment
        ' type, revenue gets -25 and the drawer pays out 25.
        receipt.Transactions.Add(New ReceiptTransactionEntity With {.TransactionType = ReceiptTransactionTypes.Revenue, .AccountId = adjustmentType.AccountId, .PoaId = original.PoaId, .Amount = adjustment.Amount})
        If adjustment.PaymentTypeId.HasValue Then receipt.Transactions.Add(New ReceiptTransactionEntity With {.TransactionType = ReceiptTransactionTypes.Payment, .PoaId = original.PoaId,
            .PaymentTypeId = adjustment.PaymentTypeId, .CashDrawerId = adjustment.CashDrawerId, .Reference = adjustment.Reference, .Amount = adjustment.Amount})
        ' UpdateReceipt fills in the receipt's id and number, which are then copied back to the
        ' adjustment.
        UpdateReceipt(receipt)
        adjustment.ReceiptId = receipt.ReceiptId
        adjustment.ReceiptNumber = receipt.ReceiptNumber
        Return items
    End Function

    Public Function GetAdjustmentReceipt(receiptId As Long) As AdjustmentReceipt
        Dim receipt = GetReceiptById(CInt(receiptId))
        If receipt Is Nothing Then Return Nothing
        ' The first payment transaction, if there is one, supplies the payment type, drawer and
        ' reference.
        Dim payment = receipt.Transactions.FirstOrDefault(Function(t) t.TransactionType = ReceiptTransactionTypes.Payment)
        ' Amount is the receipt total. With no original receipt the lookup is by id 0, and the
        ' original number is Nothing when no receipt is found.
        Return New AdjustmentReceipt With {.ReceiptId = receipt.ReceiptId, .ReceiptNumber = receipt.ReceiptNumber, .Amount = receipt.Total, .ReceiptDate = receipt.ReceiptDate,
            .OriginalReceiptId = receipt.OriginalReceiptId.GetValueOrDefault(), .ReceiptAdjustmentTypeId = receipt.ReceiptAdjustmentTypeId.GetValueOrDefault(),
            .OriginalReceiptNumber = GetReceiptById(receipt.OriginalReceiptId.GetValueOrDefault())?.ReceiptNumber, .IsVoid = receipt.IsVoid,
            .PaymentTypeId = payment?.PaymentTypeId, .CashDrawerId = payment?.CashDrawerId, .Reference = payment?.Reference}
    End Function

    Public Function GetAdjustmentTotal(criteria As TransactionCriteria) As Decimal
        ' Only non-void revenue postings with an account, from adjustment receipts, are summed
        ' within the criteria's dates and user.
        Return _GetPostings(criteria).Where(Function(p) p.IsAdjustment).Sum(Function(p) p.Amount)
    End Function

    ' The accounts that only adjustments posted to in the period.
    Public Function GetAccountsWithAdjustmentsOnlySummary(criteria As TransactionCriteria) As List(Of RevenueAccountAdjustmentReportItem)
        ' Every account name is loaded, and an account missing from it gets a Nothing name.
        Dim names = _Read(Function(c) c.Accounts.ToDictionary(Function(a) a.AccountId, Function(a) a.Name))
        ' Only accounts whose every posting in the period comes from adjustments are listed. An
        ' account with a fee posting of 10 and an adjustment of -5 is left out, while one with
        ' only -5 and -3 shows -8.
        Return _GetPostings(criteria).GroupBy(Function(p) p.AccountId).Where(Function(g) g.All(Function(p) p.IsAdjustment)).
            Select(Function(g) New RevenueAccountAdjustmentReportItem With {.AccountId = g.Key, .AccountName = names.GetValueOrDefault(g.Key), .AdjustmentTotal = g.Sum(Function(p) p.Amount)}).
            OrderBy(Function(i) i.AccountName).ToList()
    End Function

    Public Function GetVoidReceipt(receiptId As Integer) As AdjustmentReceipt
        Return GetAdjustmentReceipt(receiptId)
    End Function

    Public Sub VoidAdjustmentAndRelatedTransactions(args As VoidAdjustmentArgs)
        Using context = CreateContext()
            ' Single fails when the receipt does not exist. The receipt is tracked, so the flags
            ' set below are saved.
            Dim receipt = context.Receipts.Include(Function(r) r.Transactions).Single(Function(r) r.ReceiptId = args.ReceiptId)
            receipt.IsVoid = True
            ' Every transaction is voided, payments included, and _GetPostings then skips them.
            receipt.Transactions.ForEach(Sub(t) t.IsVoid = True)
            ' The event log row goes out in the same SaveChanges as the void.
            context.EventLogReceiptDetails.Add(New EventLogReceiptDetailsEntity With {.ReceiptId = receipt.ReceiptId, .Details = $"Voided: {args.Reason}",
                .UserId = args.UserId, .EventDateTime = Now})
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Prepaid Accounts "
    Public Function DoesPoaHaveReceipt(poaId As Integer) As Boolean
        ' This is True when any receipt, of any type, uses the prepaid account.
        Return _Read(Function(c) c.Receipts.Any(Function(r) r.PoaId = poaId))
    End Function

    Public Sub DeleteExistingPoaTransactions(poaId As Integer)
        ' Every transaction of the prepaid account is deleted, across all receipts.
        _Read(Function(c) c.ReceiptTransactions.Where(Function(t) t.PoaId = poaId).ExecuteDelete())
    End Sub
#End Region
#Region " Lists "
    Public Function GetActiveReportsCustomReceipts() As List(Of ReceiptReportComboBoxItem)
        ' Only active custom-receipt reports are listed, by name.
        Return _Read(Function(c) c.ReportDefinitions.Where(Function(r) r.IsCustomReceipt AndAlso r.IsActive).OrderBy(Function(r) r.Name).
            Select(Function(r) New ReceiptReportComboBoxItem With {.Value = r.ReportDefinitionId, .Display = r.Name}).ToList())
    End Function

    Public Function GetCustomFieldGroupsForDropDown(includeAdditionalItemFirst As Boolean, additionalItemText As String) As List(Of StandardComboBoxItem)
        Return _Items(Function(c) c.CustomFieldGroups.OrderBy(Function(g) g.Name).Select(Function(g) New StandardComboBoxItem With {.Value = g.CustomFieldGroupId, .Display = g.Name}),
                      includeAdditionalItemFirst, additionalItemText)
    End Function

    Public Function GetSources() As List(Of SourceEntity)
        Return _Read(Function(c) c.Sources.OrderBy(Function(s) s.Name).Select(Function(s) New SourceEntity With {.SourceId = s.SourceId, .Name = s.Name}).ToList())
    End Function

    Public Function GetReturnMethods(sourceId As Integer) As List(Of ReturnMethodEntity)
        ' SourceId is filled from the argument.
        Return _Read(Function(c) c.ReturnMethods.Where(Function(m) m.SourceId = sourceId).OrderBy(Function(m) m.Name).Select(Function(m) New ReturnMethodEntity With {
            .ReturnMethodId = m.ReturnMethodId, .SourceId = sourceId, .Name = m.Name, .PrintReturn = m.PrintReturn}).ToList())
    End Function

    Public Function GetReturnMethodPrintReturn(sourceName As String, returnMethodName As String) As Boolean
        ' Names must match exactly. The result is False when the pair is not found.
        Return _Read(Function(c) (From m In c.ReturnMethods Join s In c.Sources On s.SourceId Equals m.SourceId
                                  Where s.Name = sourceName AndAlso m.Name = returnMethodName Select m.PrintReturn).FirstOrDefault())
    End Function
#End Region
#Region " Private Methods "
    Private Function _Read(Of T)(query As Func(Of DocuProContext, T)) As T
        Using context = CreateContext()
            ' The context is disposed on return, so the query must produce its result inside, with
            ' ToList, Any or the like, and not return a deferred query.
            Return query(context)
        End Using
    End Function

    Private Function _Save(Of T As Class)(row As T, isNew As Boolean, items As List(Of ValidationItem)) As List(Of ValidationItem)
        ' Any validation item stops the save. Nothing or an empty list lets it go ahead.
        If items?.Count > 0 Then Return items
        Using context = CreateContext()
            ' Add inserts the row with its reachable children, and Update marks keyed entities
            ' Modified.
            If isNew Then context.Add(row) Else context.Update(row)
            context.SaveChanges()
        End Using
        ' An empty list tells the caller the row was saved.
        Return New List(Of ValidationItem)
    End Function

    Private Function _Items(query As Func(Of DocuProContext, IQueryable(Of StandardComboBoxItem)), include As Boolean, text As String) As List(Of StandardComboBoxItem)
        Dim items = _Read(Function(c) query(c).ToList())
        ' The extra entry goes first, with value 0.
        If include Then items.Insert(0, New StandardComboBoxItem(0, If(text, String.Empty)))
        Return items
    End Function

    ' Deletes the row (after deleteChildren), or, while it is in use, makes it inactive and says so.
    Private Function _DeleteOrMakeInactive(Of T As Class)(id As Integer, inUse As Func(Of DocuProContext, Boolean), makeInactive As Action(Of T), why As String,
                                                         deleteChildren As Action(Of DocuProContext)) As DeleteModelThatCanBeMadeInactiveResult
        Using context = CreateContext()
            Dim row As T = context.Find(Of T)(id)
            ' The in-use check runs before anything is changed.
            Dim result As New DeleteModelThatCanBeMadeInactiveResult With {.MadeInactive = inUse(context)}
            If result.MadeInactive Then
                makeInactive(row)
                result.Message = $"The {why}, so it was made inactive instead."
            Else
                ' The children go by ExecuteDelete at once, ahead of the SaveChanges that removes
                ' the row.
                deleteChildren?.Invoke(context)
                context.Remove(row)
                result.Deleted = True
            End If
            ' One SaveChanges writes either the inactive flag or the removal.
            context.SaveChanges()
            Return result
        End Using
    End Function

    Private Shared Function _NextReceiptNumber(context As DocuProContext) As String
        ' nextval is not undone by a rollback, so a save that fails leaves a gap in the numbers.
        Return context.Database.SqlQueryRaw(Of Long)("SELECT nextval('receipt_number_seq') AS ""Value""").Single().ToString(CultureInfo.InvariantCulture)
    End Function

    ' Deletes what the receipt holds but the items kept.
    Private Shared Sub _DeleteContents(context As DocuProContext, receiptId As Integer, keptItemIds As List(Of Integer))
        ' itemIds stays a query, so each delete below uses it as a subquery over the rows as they
        ' are then.
        Dim itemIds = context.ReceiptItems.Where(Function(i) i.ReceiptId = receiptId).Select(Function(i) i.ReceiptItemId)
        ' Inputs and fees of every item, kept or not, are removed, and UpdateReceipt inserts them
        ' again.
        context.ReceiptInputs.Where(Function(i) itemIds.Contains(i.ReceiptItemId)).ExecuteDelete()
        context.ReceiptItemFees.Where(Function(f) itemIds.Contains(f.ReceiptItemId)).ExecuteDelete()
        ' Return-tos are removed only for items that are not kept, so kept items keep their
        ' return-tos.
        context.ReceiptItemReturnTos.Where(Function(r) itemIds.Contains(r.ReceiptItemId) AndAlso Not keptItemIds.Contains(r.ReceiptItemId)).ExecuteDelete()
        ' Children go before the items they belong to. Kept items stay with their ids.
        context.ReceiptItems.Where(Function(i) i.ReceiptId = receiptId AndAlso Not keptItemIds.Contains(i.ReceiptItemId)).ExecuteDelete()
        ' Every transaction of the receipt is removed.
        context.ReceiptTransactions.Where(Function(t) t.ReceiptId = receiptId).ExecuteDelete()
    End Sub

    Private Function _GetPostings(criteria As TransactionCriteria) As List(Of (AccountId As Integer, Amount As Decimal, IsAdjustment As Boolean))
        ' Missing dates leave that end open. The end is inclusive by timestamp, so an end date at
        ' midnight leaves out later times that day.
        Dim startDate As DateTime = If(criteria.StartDate, DateTime.MinValue), endDate As DateTime = If(criteria.EndDate, DateTime.MaxValue)
        Dim anyUser As Boolean = Not criteria.UserId.HasValue, userId As Integer = criteria.UserId.GetValueOrDefault()
        ' The join with receipts supplies each posting's receipt type. Only non-void revenue
        ' postings with an account count.
        Return _Read(Function(c) (From t In c.ReceiptTransactions Join r In c.Receipts On r.ReceiptId Equals t.ReceiptId
                                  Where t.TransactionType = ReceiptTransactionTypes.Revenue AndAlso Not t.IsVoid AndAlso t.AccountId.HasValue AndAlso
                                      t.TransactionDate >= startDate AndAlso t.TransactionDate <= endDate AndAlso (anyUser OrElse t.UserId = userId)
                                  Select t.AccountId, t.Amount, r.ReceiptType).ToList()).
            Select(Function(x) (x.AccountId.Value, x.Amount, x.ReceiptType = ReceiptTypes.Adjustment)).ToList()
    End Function

    Private Function _ValidateName(name As String, otherNames As Func(Of DocuProContext, IQueryable(Of String))) As List(Of ValidationItem)
        ' The name is trimmed and lower-cased before it is compared.
        Dim lowerName As String = If(name, String.Empty).Trim().ToLowerInvariant()
        Dim message As String = If(lowerName.Length = 0, "The name is required.",
            If(_Read(Function(c) otherNames(c).Any(Function(n) n.ToLower() = lowerName)), $"The name {name.Trim()} is taken.", Nothing))
        Return _Problem("Name", message)
    End Function

    Private Function _ValidateFeeItem(feeItem As FeeItem) As List(Of ValidationItem)
        Dim knownCodes = GetFeeInputs().Select(Function(f) f.Code).ToList()
        Dim unknown = _FormulaCodes(feeItem.Formula).Except(knownCodes).ToList()
        ' The message starts as the unknown-code error and is cleared only when the formula works
        ' out.
        Dim message As String = $"The formula uses unknown fee input codes: {String.Join(", ", unknown)}."
        Try
            ' With every known code set to 1, the formula is worked out once to test its
            ' arithmetic, so "P +" ends in the catch below.
            If unknown.Count = 0 Then _EvaluateFormula(feeItem.Formula, knownCodes.ToDictionary(Function(c) c, Function(c) "1")) : message = Nothing
        Catch ex As Exception When TypeOf ex Is InvalidExpressionException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is ArithmeticException
            ' Other kinds of exception are not caught here and reach the caller.
            message = "The formula cannot be worked out."
        End Try
        Return _Problem("Formula", message)
    End Function

    Private Shared Function _Problem(propertyName As String, message As String) As List(Of ValidationItem)
        ' A Nothing message means no problem, so the list is empty.
        Return If(message Is Nothing, New List(Of ValidationItem), New List(Of ValidationItem) From {New ValidationItem(propertyName, message)})
    End Function

    Private Shared Function _FormulaCodes(formula As String) As List(Of String)
        ' A Nothing formula gives no codes. Each code is upper-cased and listed once.
        Return _codeToken.Matches(If(formula, String.Empty)).Select(Function(m) m.Value.ToUpperInvariant()).Distinct().ToList()
    End Function

    ' Each code stands for its input value (0 when none is given), in brackets, so that "2P" is refused
    ' rather than read as the digits side by side.
    Private Shared Function _EvaluateFormula(formula As String, values As Dictionary(Of String, String)) As Decimal
        If String.IsNullOrWhiteSpace(formula) Then Return 0
        ' Val takes the leading number of the input and gives 0 for a missing or non-numeric
        ' value, so "12 pages" counts as 12. With P = "-2", "10 - P" becomes "10 - (-2)", which is
        ' 12.
        Dim expression As String = _codeToken.Replace(formula, Function(m) $"({Val(values.GetValueOrDefault(m.Value.ToUpperInvariant())).ToString(CultureInfo.InvariantCulture)})")
        ' The result is rounded to cents with banker's rounding.
        Return Math.Round(Convert.ToDecimal(New DataTable().Compute(expression, Nothing), CultureInfo.InvariantCulture), 2)
    End Function
#End Region
End Class
