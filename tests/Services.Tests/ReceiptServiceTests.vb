Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.ExportClasses.FeeStructures
Imports DocuProCommon.POCO
Imports Processors.Data
Imports Xunit

Public Class ReceiptServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As ReceiptService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New ReceiptService(db.ConnectionString)
    End Sub

    ''' <summary>
    ''' Adds an active revenue account and returns its generated id, so fee items and adjustment
    ''' types can post to it.
    ''' </summary>
    Private Function _AddAccount(name As String) As Integer
        Using context = _db.CreateContext()
            Dim account As New Account With {.Name = name, .AccountType = RevenueAccountTypes.RevenueAccounts, .IsActive = True}
            context.Accounts.Add(account)
            context.SaveChanges()
            Return account.AccountId
        End Using
    End Function

    ' Charges 10 + 2 a page to an account of its own, and a flat 5 posted nowhere.
    Private Function _AddFeeStructure(name As String) As Integer
        Dim feeStructure As New FeeStructure With {.Name = name, .FeeItems = New List(Of FeeItem) From {
            New FeeItem With {.Description = "Recording", .Formula = "10 + 2 * P", .AccountId = _AddAccount(name & " fees"), .SortOrder = 1},
            New FeeItem With {.Description = "Surcharge", .Formula = "5", .SortOrder = 2}}}
        ' An empty message list means the structure saved, which fills in FeeStructureId for the
        ' caller.
        Assert.Empty(_service.SaveFeeStructure(feeStructure, True))
        Return feeStructure.FeeStructureId
    End Function

    ' A receipt for 3 pages (21), paid in cash.
    Private Function _NewReceipt(name As String, Optional feeStructureId As Integer = 0, Optional poaId As Integer? = Nothing) As ReceiptEntity
        Dim receipt As New ReceiptEntity With {.UserId = 1, .PoaId = poaId}
        ' A new fee structure is made unless an id is passed, so callers reusing a structure pass
        ' its id and any name.
        receipt.Items.Add(New ReceiptItemEntity With {.FeeStructureId = If(feeStructureId = 0, _AddFeeStructure(name), feeStructureId),
                          .Inputs = New List(Of ReceiptInputEntity) From {New ReceiptInputEntity With {.FeeInputCode = "P", .Value = "3"}}})
        receipt.Transactions.Add(New ReceiptTransactionEntity With {.TransactionType = ReceiptTransactionTypes.Payment, .PaymentTypeId = _service.GetCashPaymentTypeID(), .Amount = 21})
        ' UpdateReceipt saves a new receipt too, filling in ReceiptId, ReceiptNumber and item ids
        ' on the passed object.
        _service.UpdateReceipt(receipt)
        Return receipt
    End Function

    <Fact>
    Public Sub Receipts_PricedSavedFoundAndDeleted_NumberGivenBackWhenAsked()
        Dim receipt = _NewReceipt("Deeds")
        ' The receipt is looked up by its number, then read in full by id.
        Dim saved = _service.GetReceiptById(_service.GetIdByNumber(receipt.ReceiptNumber))
        saved.Items(0).Inputs(0).Value = "1"
        _service.UpdateReceipt(saved)
        ' With one page the total becomes 10 + 2 * 1 + 5 = 17, so saving recomputes the fees from
        ' the inputs.
        Assert.Equal(17D, _service.GetReceiptById(receipt.ReceiptId).Total)
        _service.AddEventLogReceiptDetail(New EventLogReceiptDetailsEntity With {.ReceiptId = receipt.ReceiptId, .Details = "Printed", .UserId = 1})
        ' True puts a blank at the head of the receipt types.
        Assert.Equal({"", "Standard", "Adjustment", "Prepaid"}, _service.GetReceiptTypes(True))
        ' Deleting with True gives the number back, so the next receipt made reuses it.
        _service.DeleteReceipt(receipt.ReceiptId, True)
        Dim again = _NewReceipt("", saved.Items(0).FeeStructureId.Value)
        Assert.Equal(receipt.ReceiptNumber, again.ReceiptNumber)
        _service.RemoveReceipt(again.ReceiptId)
        ' RemoveReceipt deletes the row outright, so lookup by id gives Nothing.
        Assert.Null(_service.GetReceiptById(again.ReceiptId))
    End Sub

    <Fact>
    Public Sub ReceiptContents_FeesInputsAndTransactions()
        Dim receipt = _NewReceipt("Plats")
        Dim itemId As Integer = receipt.Items(0).ReceiptItemId
        ' Only the cash payment and the posting to the structure's own account are listed; the
        ' surcharge has no account.
        Assert.Equal({"Cash", "Plats fees"}, _service.GetReceiptTransactionsInfo(receipt.ReceiptId).Select(Function(t) t.Description))
        ' User 1 is shown by the user name "admin".
        Assert.Equal("admin", _service.GetSupportReceiptDetails(receipt.ReceiptId, ReceiptTypes.Standard).ReceiptDetails(0).UserName)
        ' With 3 pages the recording fee is 10 + 2 * 3 = 16, then the flat 5 surcharge.
        Assert.Equal({16D, 5D}, _service.GetFeeItemsToBeViewedAsReceiptLineItems(receipt.ReceiptId).Select(Function(l) l.Amount))
        Assert.Equal(2, _service.GetReceiptReportFeeItems(receipt.ReceiptId).Count)
        Assert.Equal(2, _service.GetFeeItemIDsUsedForReceiptItem(itemId).Count)
        Assert.Single(_service.GetFeeInputsForReceipt(itemId))
        ' The input code is matched whatever the case, so "p" finds the saved "P" value.
        Assert.Equal("3", _service.GetFeeInputValue(itemId, "p"))
    End Sub

    <Fact>
    Public Sub FeeStructures_ValidatedListed_DeleteMakesUsedOneInactive()
        ' This structure is now used by a receipt, which decides how delete treats it below.
        Dim usedId = _NewReceipt("Mortgages").Items(0).FeeStructureId.Value
        ' Names clash whatever the case, so "MORTGAGES" is refused.
        Assert.NotEmpty(_service.SaveFeeStructure(New FeeStructure With {.Name = "MORTGAGES"}, True))
        ' The recording formula uses P, so the structure needs a pages input.
        Assert.True(_service.DoesFeeStructureRequirePagesInput(usedId))
        ' Matches are returned as given, in lower case, not as stored.
        Assert.Equal({"mortgages"}, _service.GetMatchingFeeStructures(New List(Of String) From {"mortgages", "Wills"}))
        Assert.Contains(_service.GetFeeStructuresListInitializationInfo().FeeStructures, Function(f) f.Name = "Mortgages")
        ' A structure used by a receipt is made inactive instead of deleted, while an unused one
        ' is deleted.
        Assert.True(_service.DeleteFeeStructure(usedId).MadeInactive)
        Assert.True(_service.DeleteFeeStructure(_AddFeeStructure("Liens")).Deleted)
        ' Inactive structures are left out of the dropdown.
        Assert.DoesNotContain(_service.GetFeeStructuresForDropDown(True, ""), Function(i) i.Display = "Mortgages")
    End Sub

    <Fact>
    Public Sub FeeInputs_CodeMustBeFree_DeleteRefusedWhileUsed()
        Dim names As New FeeInput With {.Code = "n", .Name = "Names"}
        Assert.Empty(_service.SaveFeeInput(names, True))
        ' Fee input codes clash whatever the case, so "N" is refused after "n".
        Assert.NotEmpty(_service.SaveFeeInput(New FeeInput With {.Code = "N", .Name = "Again"}, True))
        Assert.Equal("Names", _service.GetFeeInputEntity(names.FeeInputId).Name)
        Assert.Equal("Names", _service.ConvertFeeInputCodeToName("n"c))
        _AddFeeStructure("Releases")
        ' The P input is refused while a fee formula uses it.
        Assert.NotEmpty(_service.DeleteFeeInput(_service.GetFeeInputs().Single(Function(f) f.Code = "P").FeeInputId, "P"))
        ' The unused input deletes, though it is passed as "N" and saved as "n".
        Assert.Empty(_service.DeleteFeeInput(names.FeeInputId, "N"))
    End Sub

    <Fact>
    Public Sub FeeItems_FormulaOfKnownCodesOnly()
        Dim feeItem As New FeeItem With {.FeeStructureId = _AddFeeStructure("Easements"), .Description = "Extra", .Formula = "X * 2"}
        ' A code with no fee input, here X, is named in the single message.
        Assert.Contains("X", _service.ValidateFeeItem(feeItem).Single().Message)
        feeItem.Formula = "2P"
        ' "2P" also gets exactly one message.
        Assert.Single(_service.ValidateFeeItem(feeItem))
        feeItem.Formula = "2.5 / 0"
        ' Dividing by zero is reported as a formula that cannot be worked out.
        Assert.Equal("The formula cannot be worked out.", _service.ValidateFeeItem(feeItem).Single().Message)
        feeItem.Formula = "(P - 1) * 0.5"
        ' A formula of known codes and numbers saves with no messages.
        Assert.Empty(_service.SaveFeeItem(feeItem, True))
        _service.UpdateFeeItemActiveStatus(feeItem.FeeItemId, False)
        ' The item is read back inactive through its structure.
        Assert.False(_service.GetFeeStructures().Single(Function(f) f.Name = "Easements").FeeItems(0).IsActive)
    End Sub

    <Fact>
    Public Sub FeeSetups_ExportedThenImported()
        Dim export = _service.GetFeeInputSetupDataForExport(New List(Of Integer) From {_AddFeeStructure("Wills")})
        ' The export lists only the inputs the exported structures use, here P.
        Assert.Equal("P", export.FeeInputs.Single().Code)
        Dim codes As New List(Of String) From {"P", "Q"}
        ' Only codes with no fee input are returned, so P drops out and Q stays.
        Assert.Equal({"Q"}, _service.GetUnmatchedFeeInputs(codes))
        _service.AddMissingFeeInputsFromFeeStructureImport(New List(Of FeeInputExport) From {New FeeInputExport With {.Code = "Q", .Name = "Quarters"}})
        ' Once Q is added from the import data, no codes remain unmatched.
        Assert.Empty(_service.GetUnmatchedFeeInputs(codes))
        export.FeeStructures(0).Name = "Wills 2"
        export.FeeStructures(0).FeeItems(0).AccountId = 99999
        _service.AddFeeStructureEntities(export.FeeStructures)
        ' The imported item ends with no account, though the export named account id 99999.
        Assert.Null(_service.GetFeeStructures().Single(Function(f) f.Name = "Wills 2").FeeItems(0).AccountId)
    End Sub

    <Fact>
    Public Sub PaymentTypes_SavedListed_DeleteRefusedWhileUsed()
        Dim refund As New PaymentType With {.Name = "Refund check", .IsRefund = True, .IsReferenceRequired = True}
        Assert.Empty(_service.SavePaymentType(refund, True))
        ' The refund flag filter finds exactly the one refund type saved above.
        Assert.Single(_service.GetPaymentTypes(New PaymentTypeCriteria With {.OnlyIncludeFlaggedAsRefund = True}))
        Assert.True(_service.IsReferenceRequiredForPaymentType(refund.PaymentTypeId))
        _NewReceipt("Paid")
        ' Cash is refused because the receipt above pays with it.
        Assert.NotEmpty(_service.DeletePaymentType(_service.GetCashPaymentTypeID()))
        ' The refund type is unused, so it deletes with no messages.
        Assert.Empty(_service.DeletePaymentType(refund.PaymentTypeId))
    End Sub

    <Fact>
    Public Sub AdjustmentTypes_SavedListedDeleted()
        Dim overpaid As New ReceiptAdjustmentType With {.Name = "Overpaid", .AccountId = _AddAccount("Overpayments")}
        Assert.Empty(_service.SaveReceiptAdjustmentType(overpaid, True))
        ' The type reports a revenue account because its AccountId was set.
        Assert.True(_service.IsRevenueAccountSetupForAdjustmentType(overpaid.ReceiptAdjustmentTypeId))
        ' The edit screen lists the new account among the revenue accounts.
        Assert.Contains("Overpayments", _service.GetEditReceiptAdjustmentTypeInitializationInfo().RevenueAccounts.Select(Function(a) a.Display))
        _service.DeleteReceiptAdjustmentType(overpaid.ReceiptAdjustmentTypeId)
        Assert.DoesNotContain(_service.GetReceiptAdjustmentTypes(New ReceiptAdjustmentTypeCriteria()), Function(a) a.Name = "Overpaid")
    End Sub

    <Fact>
    Public Sub AdjustmentsAndCashDrawers_ValidatedPostedTotalled_ThenVoided_DrawerInUseMadeInactive()
        Dim adjustmentType As New ReceiptAdjustmentType With {.Name = "Refund", .AccountId = _AddAccount("Refunds")}
        _service.SaveReceiptAdjustmentType(adjustmentType, True)
        Dim drawer As New CashDrawer With {.Name = "Till"}
        Assert.Empty(_service.SaveCashDrawer(drawer, True))
        Dim original = _NewReceipt("Adjusted")
        ' User 1 may void their own adjustments.
        Assert.True(_service.GetReceiptAdjustmentInitializationInfo(1).CanVoidOwnAdjustment)
        Dim adjustment As New AdjustmentReceipt With {.OriginalReceiptId = original.ReceiptId, .ReceiptAdjustmentTypeId = adjustmentType.ReceiptAdjustmentTypeId,
            .Amount = -4D, .PaymentTypeId = _service.GetCashPaymentTypeID()}
        ' Without a cash drawer the save returns one message, tied to the CashDrawerId property.
        Assert.Equal("CashDrawerId", _service.SaveReceiptAdjustment(adjustment, 1, "ws1").Single().PropertyName)
        adjustment.CashDrawerId = drawer.CashDrawerId
        ' With the drawer set the adjustment saves, which fills in its ReceiptId.
        Assert.Empty(_service.SaveReceiptAdjustment(adjustment, 1, "ws1"))
        ' The adjustment carries the number of the receipt it adjusts.
        Assert.Equal(original.ReceiptNumber, _service.GetAdjustmentReceipt(adjustment.ReceiptId).OriginalReceiptNumber)
        Dim period As New TransactionCriteria With {.StartDate = Date.Today}
        ' The period starts today, so only today's adjustments count: the one of -4.
        Assert.Equal(-4D, _service.GetAdjustmentTotal(period))
        ' Only the account the adjustment type posts to appears in the summary.
        Assert.Equal("Refunds", _service.GetAccountsWithAdjustmentsOnlySummary(period).Single().AccountName)
        _service.VoidAdjustmentAndRelatedTransactions(New VoidAdjustmentArgs With {.ReceiptId = adjustment.ReceiptId, .UserId = 1, .Reason = "Keyed twice"})
        Assert.True(_service.GetVoidReceipt(adjustment.ReceiptId).VoidReceipt.IsVoid)
        ' Voiding takes the adjustment out of the period total, leaving 0.
        Assert.Equal(0D, _service.GetAdjustmentTotal(period))
        ' The drawer is used by the adjustment, so it is made inactive instead of deleted.
        Assert.True(_service.DeleteCashDrawer(drawer.CashDrawerId).MadeInactive)
        ' Default criteria list no inactive drawers, so the list is now empty.
        Assert.Empty(_service.GetCashDrawers(New CashDrawerCriteria()))
    End Sub

    <Fact>
    Public Sub PrepaidAccounts_ReceiptsAndTransactions()
        Dim receipt = _NewReceipt("Prepaid", poaId:=77)
        ' The receipt was saved with PoaId 77, which links it to that prepaid account.
        Assert.True(_service.DoesPoaHaveReceipt(77))
        _service.DeleteExistingPoaTransactions(77)
        ' After the prepaid transactions are removed, one of the receipt's two listed transactions
        ' is left.
        Assert.Single(_service.GetReceiptTransactionsInfo(receipt.ReceiptId))
    End Sub

    <Fact>
    Public Sub Lists_CustomReceiptsFieldGroupsSourcesAndReturnMethods()
        Using context = _db.CreateContext()
            context.ReportDefinitions.Add(New ReportDefinitionRow With {.Name = "Receipt A", .IsCustomReceipt = True, .IsActive = True})
            Dim source As New DocumentSource With {.Name = "Title company"}
            context.Sources.Add(source)
            context.CustomFieldGroups.Add(New CustomFieldGroup With {.Name = "Vitals"})
            ' The source is saved first so its generated SourceId exists for the return method
            ' added next.
            context.SaveChanges()
            context.ReturnMethods.Add(New DocumentReturnMethod With {.SourceId = source.SourceId, .Name = "Mail", .PrintReturn = True})
            context.SaveChanges()
        End Using
        Assert.Equal("Receipt A", _service.GetActiveReportsCustomReceipts().Single().Display)
        ' True puts a blank entry ahead of the group names.
        Assert.Equal({"", "Vitals"}, _service.GetCustomFieldGroupsForDropDown(True, "").Select(Function(g) g.Display))
        Assert.Equal("Mail", _service.GetReturnMethods(_service.GetSources().Single().SourceId).Single().Name)
        ' The return method is found by source name and method name, and reports its print-return
        ' flag.
        Assert.True(_service.GetReturnMethodPrintReturn("Title company", "Mail"))
    End Sub
End Class
