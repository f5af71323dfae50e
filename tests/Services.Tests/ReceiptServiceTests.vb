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

    Private Function _AddAccount(name As String, Optional accountType As RevenueAccountTypes = RevenueAccountTypes.RevenueAccounts) As Integer
        Using context = _db.CreateContext()
            Dim account As New Account With {.Name = name, .AccountType = accountType, .IsActive = True}
            context.Accounts.Add(account)
            context.SaveChanges()
            Return account.AccountId
        End Using
    End Function

    ''' <summary>Charges 10 + 2 a page to a new account, and a flat 5 posted nowhere.</summary>
    Private Function _AddFeeStructure(name As String) As FeeStructure
        Dim feeStructure As New FeeStructure With {.Name = name, .FeeItems = New List(Of FeeItem) From {
            New FeeItem With {.Description = "Recording", .Formula = "10 + 2 * P", .AccountId = _AddAccount(name & " fees"), .SortOrder = 1},
            New FeeItem With {.Description = "Surcharge", .Formula = "5", .SortOrder = 2}}}
        Assert.Empty(_service.SaveFeeStructure(feeStructure, True))
        Return feeStructure
    End Function

    Private Function _SaveReceipt(feeStructureName As String, Optional pages As String = "3", Optional poaId As Integer? = Nothing) As ReceiptEntity
        Dim receipt As New ReceiptEntity With {.UserId = 1, .PoaId = poaId}
        receipt.Items.Add(New ReceiptItemEntity With {.FeeStructureId = _service.GetFeeStructures().Single(Function(f) f.Name = feeStructureName).FeeStructureId,
                          .Inputs = New List(Of ReceiptInputEntity) From {New ReceiptInputEntity With {.FeeInputCode = "P", .Value = pages}}})
        receipt.Transactions.Add(New ReceiptTransactionEntity With {.TransactionType = ReceiptTransactionTypes.Payment, .PaymentTypeId = _service.GetCashPaymentTypeID(), .Amount = 21})
        _service.UpdateReceipt(receipt)
        Return receipt
    End Function

    <Fact>
    Public Sub Receipts_PricedSavedFoundAndDeleted_NumberGivenBackWhenAsked()
        _AddFeeStructure("Deeds")
        Dim receipt = _SaveReceipt("Deeds")
        Dim saved = _service.GetReceiptById(receipt.ReceiptId)
        Assert.Equal(21D, saved.Total)
        Assert.Equal(16D, saved.Transactions.Single(Function(t) t.TransactionType = ReceiptTransactionTypes.Revenue).Amount)
        Assert.Equal(receipt.ReceiptId, _service.GetIdByNumber(receipt.ReceiptNumber))
        saved.Items.Single().Inputs.Single().Value = "1"
        _service.UpdateReceipt(saved)
        Assert.Equal(17D, _service.GetReceiptById(receipt.ReceiptId).Total)
        _service.AddEventLogReceiptDetail(New EventLogReceiptDetailsEntity With {.ReceiptId = receipt.ReceiptId, .Details = "Printed", .UserId = 1})
        Using context = _db.CreateContext()
            Assert.Equal("Printed", context.EventLogReceiptDetails.Single().Details)
        End Using
        Assert.Equal({"", "Standard", "Adjustment", "Prepaid"}, _service.GetReceiptTypes(True))
        _service.DeleteReceipt(receipt.ReceiptId, True)
        Dim again = _SaveReceipt("Deeds")
        Assert.Equal(receipt.ReceiptNumber, again.ReceiptNumber)
        _service.RemoveReceipt(again.ReceiptId)
        Assert.NotEqual(receipt.ReceiptNumber, _SaveReceipt("Deeds").ReceiptNumber)
    End Sub

    <Fact>
    Public Sub ReceiptContents_FeesInputsAndTransactions()
        _AddFeeStructure("Plats")
        Dim receipt = _SaveReceipt("Plats")
        Dim itemId As Integer = receipt.Items.Single().ReceiptItemId
        Assert.Equal({"Cash", "Plats fees"}, _service.GetReceiptTransactionsInfo(receipt.ReceiptId).Select(Function(t) t.Description))
        Dim details = _service.GetSupportReceiptDetails(receipt.ReceiptId, ReceiptTypes.Standard)
        Assert.Equal("admin", details.ReceiptDetails.Single().UserName)
        Assert.Single(details.ReceiptDetailItems)
        Dim lines = _service.GetFeeItemsToBeViewedAsReceiptLineItems(receipt.ReceiptId)
        Assert.Equal({16D, 5D}, lines.Select(Function(l) l.Amount))
        Assert.Equal(21D, _service.GetReceiptReportFeeItems(receipt.ReceiptId).Sum(Function(f) f.Amount))
        Assert.Equal(lines.Select(Function(l) l.FeeItemId), _service.GetFeeItemIDsUsedForReceiptItem(itemId))
        Assert.Equal("P", _service.GetFeeInputsForReceipt(itemId).Single().FeeInputCode)
        Assert.Equal("3", _service.GetFeeInputValue(itemId, "p"))
    End Sub

    <Fact>
    Public Sub FeeStructures_ValidatedListed_DeleteMakesUsedOneInactive()
        Dim used = _AddFeeStructure("Mortgages")
        Assert.NotEmpty(_service.SaveFeeStructure(New FeeStructure With {.Name = "MORTGAGES"}, True))
        Dim unused As New FeeStructure With {.Name = "Liens", .FeeItems = New List(Of FeeItem) From {New FeeItem With {.Description = "Flat", .Formula = "40"}}}
        Assert.Empty(_service.SaveFeeStructure(unused, True))
        Assert.Equal("(none)", _service.GetFeeStructuresForDropDown(True, "(none)").First().Display)
        Assert.True(_service.DoesFeeStructureRequirePagesInput(used.FeeStructureId))
        Assert.Equal({"liens"}, _service.GetMatchingFeeStructures(New List(Of String) From {"liens", "Wills"}))
        Assert.Contains(_service.GetFeeStructuresListInitializationInfo().FeeStructures, Function(f) f.Name = "Liens")
        _SaveReceipt("Mortgages")
        Assert.True(_service.DeleteFeeStructure(used.FeeStructureId).MadeInactive)
        Assert.True(_service.DeleteFeeStructure(unused.FeeStructureId).Deleted)
        Assert.Empty(_service.GetFeeStructuresForDropDown(False, Nothing).Where(Function(i) i.Display = "Mortgages" OrElse i.Display = "Liens"))
    End Sub

    <Fact>
    Public Sub FeeInputs_CodeMustBeFree_DeleteRefusedWhileUsed()
        Dim names As New FeeInput With {.Code = "n", .Name = "Names"}
        Assert.Empty(_service.SaveFeeInput(names, True))
        Assert.NotEmpty(_service.SaveFeeInput(New FeeInput With {.Code = "P", .Name = "Pages again"}, True))
        Assert.Equal("Names", _service.GetFeeInputEntity(names.FeeInputId).Name)
        Assert.Equal("Names", _service.ConvertFeeInputCodeToName("n"c))
        _AddFeeStructure("Releases")
        Assert.NotEmpty(_service.DeleteFeeInput(_service.GetFeeInputs().Single(Function(f) f.Code = "P").FeeInputId, "P"))
        Assert.Empty(_service.DeleteFeeInput(names.FeeInputId, "N"))
        Assert.Null(_service.GetFeeInputEntity(names.FeeInputId))
    End Sub

    <Fact>
    Public Sub FeeItems_FormulaOfKnownCodesOnly()
        Dim feeItem As New FeeItem With {.FeeStructureId = _AddFeeStructure("Easements").FeeStructureId, .Description = "Extra", .Formula = "X * 2"}
        Assert.Contains("X", _service.ValidateFeeItem(feeItem).Single().Message)
        feeItem.Formula = "2 * (P"
        Assert.Single(_service.ValidateFeeItem(feeItem))
        feeItem.Formula = "(P - 1) * 0.5"
        Assert.Empty(_service.SaveFeeItem(feeItem, True))
        _service.UpdateFeeItemActiveStatus(feeItem.FeeItemId, False)
        Assert.False(_service.GetFeeStructures().Single(Function(f) f.Name = "Easements").FeeItems.Single(Function(i) i.Description = "Extra").IsActive)
    End Sub

    <Fact>
    Public Sub FeeSetups_ExportedThenImported()
        Dim export = _service.GetFeeInputSetupDataForExport(New List(Of Integer) From {_AddFeeStructure("Wills").FeeStructureId})
        Assert.Equal("P", export.FeeInputs.Single().Code)
        Assert.Equal({"Q"}, _service.GetUnmatchedFeeInputs(New List(Of String) From {"P", "Q"}))
        _service.AddMissingFeeInputsFromFeeStructureImport(New List(Of FeeInputExport) From {New FeeInputExport With {.Code = "Q", .Name = "Quarters"}})
        Assert.Empty(_service.GetUnmatchedFeeInputs(New List(Of String) From {"P", "Q"}))
        export.FeeStructures.Single().Name = "Wills (imported)"
        export.FeeStructures.Single().FeeItems(0).AccountId = 99999
        _service.AddFeeStructureEntities(export.FeeStructures)
        Assert.Null(_service.GetFeeStructures().Single(Function(f) f.Name = "Wills (imported)").FeeItems(0).AccountId)
    End Sub

    <Fact>
    Public Sub PaymentTypes_SavedListed_DeleteRefusedWhileUsed()
        Dim refund As New PaymentType With {.Name = "Refund check", .IsRefund = True, .IsReferenceRequired = True}
        Assert.Empty(_service.SavePaymentType(refund, True))
        Assert.Equal({"Refund check"}, _service.GetPaymentTypes(New PaymentTypeCriteria With {.OnlyIncludeFlaggedAsRefund = True}).Select(Function(p) p.Name))
        Assert.True(_service.IsReferenceRequiredForPaymentType(refund.PaymentTypeId))
        _AddFeeStructure("Paid")
        _SaveReceipt("Paid")
        Assert.NotEmpty(_service.DeletePaymentType(_service.GetCashPaymentTypeID()))
        Assert.Empty(_service.DeletePaymentType(refund.PaymentTypeId))
    End Sub

    <Fact>
    Public Sub CashDrawers_SavedListed_DeleteMakesUsedOneInactive()
        Dim front As New CashDrawer With {.Name = "Front"}, back As New CashDrawer With {.Name = "Back"}
        Assert.Empty(_service.SaveCashDrawer(front, True))
        Assert.Empty(_service.SaveCashDrawer(back, True))
        Assert.NotEmpty(_service.SaveCashDrawer(New CashDrawer With {.Name = "front"}, True))
        _AddFeeStructure("Drawn")
        Dim receipt = _SaveReceipt("Drawn")
        receipt.Transactions.Single(Function(t) t.TransactionType = ReceiptTransactionTypes.Payment).CashDrawerId = front.CashDrawerId
        _service.UpdateReceipt(receipt)
        Assert.True(_service.DeleteCashDrawer(front.CashDrawerId).MadeInactive)
        Assert.True(_service.DeleteCashDrawer(back.CashDrawerId).Deleted)
        Assert.DoesNotContain(_service.GetCashDrawers(New CashDrawerCriteria()), Function(c) c.Name = "Front")
        Assert.Contains(_service.GetCashDrawers(New CashDrawerCriteria With {.IncludeInactive = True}), Function(c) c.Name = "Front")
    End Sub

    <Fact>
    Public Sub AdjustmentTypes_SavedListedDeleted()
        Dim withAccount As New ReceiptAdjustmentType With {.Name = "Overpaid", .AccountId = _AddAccount("Overpayments")}
        Dim without As New ReceiptAdjustmentType With {.Name = "Other"}
        _AddAccount("Escrow", RevenueAccountTypes.OtherAccounts)
        Assert.Empty(_service.SaveReceiptAdjustmentType(withAccount, True))
        Assert.Empty(_service.SaveReceiptAdjustmentType(without, True))
        Assert.True(_service.IsRevenueAccountSetupForAdjustmentType(withAccount.ReceiptAdjustmentTypeId))
        Dim accounts = _service.GetEditReceiptAdjustmentTypeInitializationInfo().RevenueAccounts
        Assert.Contains(accounts, Function(a) a.Display = "Overpayments")
        Assert.DoesNotContain(accounts, Function(a) a.Display = "Escrow")
        _service.DeleteReceiptAdjustmentType(without.ReceiptAdjustmentTypeId)
        Assert.DoesNotContain(_service.GetReceiptAdjustmentTypes(New ReceiptAdjustmentTypeCriteria With {.IncludeInactive = True}), Function(a) a.Name = "Other")
    End Sub

    <Fact>
    Public Sub Adjustments_ValidatedPostedTotalled_ThenVoided()
        Dim adjustmentType As New ReceiptAdjustmentType With {.Name = "Refund", .AccountId = _AddAccount("Refunds")}
        _service.SaveReceiptAdjustmentType(adjustmentType, True)
        Dim drawer As New CashDrawer With {.Name = "Till"}
        _service.SaveCashDrawer(drawer, True)
        _AddFeeStructure("Adjusted")
        Dim original = _SaveReceipt("Adjusted")
        Dim info = _service.GetReceiptAdjustmentInitializationInfo(1)
        Assert.True(info.CanVoidOwnAdjustment)
        Dim adjustment As New AdjustmentReceipt With {.OriginalReceiptId = original.ReceiptId, .ReceiptAdjustmentTypeId = adjustmentType.ReceiptAdjustmentTypeId,
            .Amount = -4D, .PaymentTypeId = _service.GetCashPaymentTypeID()}
        Assert.Equal("CashDrawerId", _service.SaveReceiptAdjustment(adjustment, 1, "ws1").Single().PropertyName)
        adjustment.CashDrawerId = drawer.CashDrawerId
        Assert.Empty(_service.SaveReceiptAdjustment(adjustment, 1, "ws1"))
        Assert.Equal(original.ReceiptNumber, _service.GetAdjustmentReceipt(adjustment.ReceiptId).OriginalReceiptNumber)
        Dim period As New TransactionCriteria With {.StartDate = Date.Today, .EndDate = Date.Today.AddDays(1), .UserId = 1}
        Assert.Equal(-4D, _service.GetAdjustmentTotal(period))
        Assert.Equal("Refunds", _service.GetAccountsWithAdjustmentsOnlySummary(period).Single().AccountName)
        _service.VoidAdjustmentAndRelatedTransactions(New VoidAdjustmentArgs With {.ReceiptId = adjustment.ReceiptId, .UserId = 1, .Reason = "Keyed twice"})
        Assert.True(_service.GetVoidReceipt(adjustment.ReceiptId).VoidReceipt.IsVoid)
        Assert.Equal(0D, _service.GetAdjustmentTotal(period))
    End Sub

    <Fact>
    Public Sub PrepaidAccounts_ReceiptsAndTransactions()
        _AddFeeStructure("Prepaid")
        Dim receipt = _SaveReceipt("Prepaid", poaId:=77)
        Assert.True(_service.DoesPoaHaveReceipt(77))
        _service.DeleteExistingPoaTransactions(77)
        Assert.Single(_service.GetReceiptTransactionsInfo(receipt.ReceiptId))
    End Sub

    <Fact>
    Public Sub Lists_CustomReceiptsFieldGroupsSourcesAndReturnMethods()
        Using context = _db.CreateContext()
            context.ReportDefinitions.AddRange(New ReportDefinition With {.Name = "Receipt A", .IsCustomReceipt = True, .IsActive = True},
                                               New ReportDefinition With {.Name = "Receipt old", .IsCustomReceipt = True})
            Dim source As New DocumentSource With {.Name = "Title company"}
            context.Sources.Add(source)
            context.CustomFieldGroups.Add(New CustomFieldGroup With {.Name = "Vitals"})
            context.SaveChanges()
            context.ReturnMethods.AddRange(New DocumentReturnMethod With {.SourceId = source.SourceId, .Name = "Mail", .PrintReturn = True},
                                           New DocumentReturnMethod With {.SourceId = source.SourceId, .Name = "Pick up"})
            context.SaveChanges()
        End Using
        Assert.Equal({"Receipt A"}, _service.GetActiveReportsCustomReceipts().Select(Function(r) r.Display))
        Assert.Equal({"", "Vitals"}, _service.GetCustomFieldGroupsForDropDown(True, "").Select(Function(g) g.Display))
        Assert.Equal({"Mail", "Pick up"}, _service.GetReturnMethods(_service.GetSources().Single().SourceId).Select(Function(m) m.Name))
        Assert.True(_service.GetReturnMethodPrintReturn("Title company", "Mail"))
    End Sub
End Class
