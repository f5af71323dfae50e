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

    ''' <summary>A feeStructure charging 10 + 2 a page to the account, and a flat 5 posted nowhere.</summary>
    Private Function _AddFeeStructure(name As String, accountId As Integer) As FeeStructure
        Dim feeStructure As New FeeStructure With {.Name = name, .FeeItems = New List(Of FeeItem) From {
            New FeeItem With {.Description = "Recording", .Formula = "10 + 2 * P", .AccountId = accountId, .SortOrder = 1},
            New FeeItem With {.Description = "Surcharge", .Formula = "5", .SortOrder = 2}}}
        Assert.Empty(_service.SaveFeeStructure(feeStructure, True))
        Return feeStructure
    End Function

    Private Function _SaveReceipt(feeStructureId As Integer, pages As String, Optional poaId As Integer? = Nothing) As ReceiptEntity
        Dim receipt As New ReceiptEntity With {.UserId = 1, .Workstation = "ws1", .PoaId = poaId}
        receipt.Items.Add(New ReceiptItemEntity With {.FeeStructureId = feeStructureId, .Description = "Deed",
                          .Inputs = New List(Of ReceiptInputEntity) From {New ReceiptInputEntity With {.FeeInputCode = "P", .Value = pages}}})
        receipt.Transactions.Add(New ReceiptTransactionEntity With {.TransactionType = ReceiptTransactionTypes.Payment,
                                 .PaymentTypeId = _service.GetCashPaymentTypeID(), .Amount = 21})
        _service.UpdateReceipt(receipt)
        Return receipt
    End Function

    <Fact>
    Public Sub Receipts_SavePricedFindDeleteAndGiveNumberBack()
        Dim accountId = _AddAccount("Recording fees")
        Dim receipt = _SaveReceipt(_AddFeeStructure("Deeds R", accountId).FeeStructureId, "3")
        Dim saved = _service.GetReceiptById(receipt.ReceiptId)
        Assert.Equal(21D, saved.Total)
        Assert.Equal("3", saved.Items.Single().Inputs.Single().Value)
        Assert.Equal(16D, saved.Transactions.Single(Function(t) t.TransactionType = ReceiptTransactionTypes.Revenue).Amount)
        Assert.Equal(receipt.ReceiptId, _service.GetIdByNumber(receipt.ReceiptNumber))
        saved.Items.Single().Inputs.Single().Value = "1"
        _service.UpdateReceipt(saved)
        saved = _service.GetReceiptById(receipt.ReceiptId)
        Assert.Equal(17D, saved.Total)
        Assert.Equal(2, saved.Transactions.Count)
        _service.AddEventLogReceiptDetail(New EventLogReceiptDetailsEntity With {.ReceiptId = receipt.ReceiptId, .Details = "Printed", .UserId = 1})
        Using context = _db.CreateContext()
            Assert.Equal("Printed", context.EventLogReceiptDetails.Single(Function(e) e.ReceiptId = receipt.ReceiptId).Details)
        End Using
        Assert.Equal({"", "Standard", "Adjustment", "Prepaid"}, _service.GetReceiptTypes(True))
        Dim number As String = receipt.ReceiptNumber
        _service.DeleteReceipt(receipt.ReceiptId, True)
        Assert.Null(_service.GetReceiptById(receipt.ReceiptId))
        Dim again = _SaveReceipt(saved.Items.Single().FeeStructureId.Value, "1")
        Assert.Equal(number, again.ReceiptNumber)
        _service.RemoveReceipt(again.ReceiptId)
        Assert.Equal(0, _service.GetIdByNumber(number))
        Assert.NotEqual(number, _SaveReceipt(saved.Items.Single().FeeStructureId.Value, "1").ReceiptNumber)
    End Sub

    <Fact>
    Public Sub ReceiptContents_ItemsFeesInputsAndTransactions()
        Dim receipt = _SaveReceipt(_AddFeeStructure("Deeds C", _AddAccount("Contents fees")).FeeStructureId, "3")
        Dim itemId As Integer = receipt.Items.Single().ReceiptItemId
        Dim transactions = _service.GetReceiptTransactionsInfo(receipt.ReceiptId)
        Assert.Equal({"Cash", "Contents fees"}, transactions.Select(Function(t) t.Description))
        Dim details = _service.GetSupportReceiptDetails(receipt.ReceiptId, ReceiptTypes.Standard)
        Assert.Equal("admin", details.ReceiptDetails.Single().UserName)
        Assert.Equal(2, details.Transactions.Count)
        Assert.Single(details.ReceiptDetailItems)
        Dim lines = _service.GetFeeItemsToBeViewedAsReceiptLineItems(receipt.ReceiptId)
        Assert.Equal({16D, 5D}, lines.Select(Function(l) l.Amount))
        Assert.Equal(21D, _service.GetReceiptReportFeeItems(receipt.ReceiptId).Sum(Function(f) f.Amount))
        Assert.Equal(lines.Select(Function(l) l.FeeItemId), _service.GetFeeItemIDsUsedForReceiptItem(itemId))
        Assert.Equal("P", _service.GetFeeInputsForReceipt(itemId).Single().FeeInputCode)
        Assert.Equal("3", _service.GetFeeInputValue(itemId, "p"))
        Assert.Equal("", _service.GetFeeInputValue(itemId, "Z"))
    End Sub

    <Fact>
    Public Sub FeeStructures_SaveListDeleteOrMakeInactive()
        Assert.Equal("Name", _service.SaveFeeStructure(New FeeStructure With {.Name = " "}, True).Single().PropertyName)
        Dim used = _AddFeeStructure("Mortgages", _AddAccount("Mortgage fees"))
        Assert.NotEmpty(_service.SaveFeeStructure(New FeeStructure With {.Name = "MORTGAGES"}, True))
        Dim unused As New FeeStructure With {.Name = "Plats", .FeeItems = New List(Of FeeItem) From {New FeeItem With {.Description = "Flat", .Formula = "40"}}}
        Assert.Empty(_service.SaveFeeStructure(unused, True))
        Assert.Equal({"Recording", "Surcharge"}, _service.GetFeeStructures().Single(Function(f) f.Name = "Mortgages").FeeItems.Select(Function(i) i.Description))
        Dim dropDown = _service.GetFeeStructuresForDropDown(True, "(none)")
        Assert.Equal("(none)", dropDown.First().Display)
        Assert.Contains(dropDown, Function(i) i.Value = unused.FeeStructureId)
        Assert.True(_service.DoesFeeStructureRequirePagesInput(used.FeeStructureId))
        Assert.False(_service.DoesFeeStructureRequirePagesInput(unused.FeeStructureId))
        Assert.Equal({"plats"}, _service.GetMatchingFeeStructures(New List(Of String) From {"plats", "Liens"}))
        Dim info = _service.GetFeeStructuresListInitializationInfo()
        Assert.Contains(info.FeeInputs, Function(f) f.Code = "P")
        Assert.Equal(0, info.FeeInputInputInitializationInfo.CustomFields.First().Value)
        _SaveReceipt(used.FeeStructureId, "2")
        Dim result = _service.DeleteFeeStructure(used.FeeStructureId)
        Assert.True(result.MadeInactive)
        Assert.Contains("inactive", result.Message)
        Assert.True(_service.DeleteFeeStructure(unused.FeeStructureId).Deleted)
        Assert.DoesNotContain(_service.GetFeeStructuresForDropDown(False, Nothing), Function(i) i.Value = used.FeeStructureId)
    End Sub

    <Fact>
    Public Sub FeeInputs_CodeMustBeFree_DeleteRefusedWhileUsed()
        Dim names As New FeeInput With {.Code = "n", .Name = "Names"}
        Assert.Empty(_service.SaveFeeInput(names, True))
        Assert.Equal("Code", _service.SaveFeeInput(New FeeInput With {.Code = "P", .Name = "Pages again"}, True).Single().PropertyName)
        Assert.Equal("Code", _service.SaveFeeInput(New FeeInput With {.Code = "NN", .Name = "Two"}, True).Single().PropertyName)
        Assert.Contains(_service.GetFeeInputs(), Function(f) f.Code = "N")
        Assert.Equal("Names", _service.GetFeeInputEntity(names.FeeInputId).Name)
        Assert.Equal("Names", _service.ConvertFeeInputCodeToName("n"c))
        Dim pages = _service.GetFeeInputs().Single(Function(f) f.Code = "P")
        _AddFeeStructure("Liens", _AddAccount("Lien fees"))
        Assert.Contains("Recording", _service.DeleteFeeInput(pages.FeeInputId, "P").Single().Message)
        Assert.Empty(_service.DeleteFeeInput(names.FeeInputId, "N"))
        Assert.Null(_service.GetFeeInputEntity(names.FeeInputId))
    End Sub

    <Fact>
    Public Sub FeeItems_FormulaUsesOnlyKnownCodes()
        Dim feeStructure = _AddFeeStructure("Releases", _AddAccount("Release fees"))
        Dim feeItem As New FeeItem With {.FeeStructureId = feeStructure.FeeStructureId, .Description = "Extra", .Formula = "X * 2"}
        Assert.Contains("X", _service.ValidateFeeItem(feeItem).Single().Message)
        feeItem.Formula = "2 * (P"
        Assert.Equal("Formula", _service.ValidateFeeItem(feeItem).Single().PropertyName)
        feeItem.Formula = "(P - 1) * 0.5"
        Assert.Empty(_service.SaveFeeItem(feeItem, True))
        _service.UpdateFeeItemActiveStatus(feeItem.FeeItemId, False)
        Assert.False(_service.GetFeeStructures().Single(Function(f) f.Name = "Releases").FeeItems.Single(Function(i) i.Description = "Extra").IsActive)
    End Sub

    <Fact>
    Public Sub FeeSetups_ExportThenImport()
        Dim feeStructure = _AddFeeStructure("Easements", _AddAccount("Easement fees"))
        Dim export = _service.GetFeeInputSetupDataForExport(New List(Of Integer) From {feeStructure.FeeStructureId})
        Assert.Equal("P", export.FeeInputs.Single().Code)
        Assert.Equal(2, export.FeeStructures.Single().FeeItems.Count)
        Assert.Equal({"Q"}, _service.GetUnmatchedFeeInputs(New List(Of String) From {"P", "Q"}))
        _service.AddMissingFeeInputsFromFeeStructureImport(New List(Of FeeInputExport) From {New FeeInputExport With {.Code = "P", .Name = "Pages"}, New FeeInputExport With {.Code = "Q", .Name = "Quarters"}})
        Assert.Empty(_service.GetUnmatchedFeeInputs(New List(Of String) From {"P", "Q"}))
        export.FeeStructures.Single().Name = "Easements (imported)"
        export.FeeStructures.Single().FeeItems(0).AccountId = 99999
        _service.AddFeeStructureEntities(export.FeeStructures)
        Dim imported = _service.GetFeeStructures().Single(Function(f) f.Name = "Easements (imported)")
        Assert.Equal(2, imported.FeeItems.Count)
        Assert.Null(imported.FeeItems(0).AccountId)
    End Sub

    <Fact>
    Public Sub PaymentTypes_SaveListDelete()
        Dim refund As New PaymentType With {.Name = "Refund check", .IsRefund = True, .IsReferenceRequired = True}
        Assert.Empty(_service.SavePaymentType(refund, True))
        Assert.NotEmpty(_service.SavePaymentType(New PaymentType With {.Name = "cash"}, True))
        Assert.Equal({"Refund check"}, _service.GetPaymentTypes(New PaymentTypeCriteria With {.OnlyIncludeFlaggedAsRefund = True}).Select(Function(p) p.Name))
        Assert.True(_service.IsReferenceRequiredForPaymentType(refund.PaymentTypeId))
        Dim cashId = _service.GetCashPaymentTypeID()
        Assert.False(_service.IsReferenceRequiredForPaymentType(cashId))
        _SaveReceipt(_AddFeeStructure("Cash use", _AddAccount("Cash use fees")).FeeStructureId, "1")
        Assert.NotEmpty(_service.DeletePaymentType(cashId))
        Assert.Empty(_service.DeletePaymentType(refund.PaymentTypeId))
        Assert.DoesNotContain(_service.GetPaymentTypes(New PaymentTypeCriteria With {.IncludeInactive = True}), Function(p) p.Name = "Refund check")
    End Sub

    <Fact>
    Public Sub CashDrawers_SaveListDeleteOrMakeInactive()
        Dim front As New CashDrawer With {.Name = "Front"}, back As New CashDrawer With {.Name = "Back"}
        Assert.Empty(_service.SaveCashDrawer(front, True))
        Assert.Empty(_service.SaveCashDrawer(back, True))
        Assert.NotEmpty(_service.SaveCashDrawer(New CashDrawer With {.Name = "front"}, True))
        Dim receipt = _SaveReceipt(_AddFeeStructure("Drawer use", _AddAccount("Drawer fees")).FeeStructureId, "1")
        receipt.Transactions.Single(Function(t) t.TransactionType = ReceiptTransactionTypes.Payment).CashDrawerId = front.CashDrawerId
        _service.UpdateReceipt(receipt)
        Assert.True(_service.DeleteCashDrawer(front.CashDrawerId).MadeInactive)
        Assert.True(_service.DeleteCashDrawer(back.CashDrawerId).Deleted)
        Assert.Empty(_service.GetCashDrawers(New CashDrawerCriteria()).Where(Function(c) c.Name = "Front"))
        Assert.False(_service.GetCashDrawers(New CashDrawerCriteria With {.IncludeInactive = True}).Single(Function(c) c.Name = "Front").IsActive)
    End Sub

    <Fact>
    Public Sub AdjustmentTypes_SaveListDelete()
        Dim accountId = _AddAccount("Overpayments")
        _AddAccount("Escrow", RevenueAccountTypes.OtherAccounts)
        Dim withAccount As New ReceiptAdjustmentType With {.Name = "Overpaid", .AccountId = accountId}
        Dim without As New ReceiptAdjustmentType With {.Name = "Other"}
        Assert.Empty(_service.SaveReceiptAdjustmentType(withAccount, True))
        Assert.Empty(_service.SaveReceiptAdjustmentType(without, True))
        Assert.NotEmpty(_service.SaveReceiptAdjustmentType(New ReceiptAdjustmentType With {.Name = "OVERPAID"}, True))
        Assert.True(_service.IsRevenueAccountSetupForAdjustmentType(withAccount.ReceiptAdjustmentTypeId))
        Assert.False(_service.IsRevenueAccountSetupForAdjustmentType(without.ReceiptAdjustmentTypeId))
        Dim info = _service.GetEditReceiptAdjustmentTypeInitializationInfo()
        Assert.Equal("", info.RevenueAccounts.First().Display)
        Assert.Contains(info.RevenueAccounts, Function(a) a.Value = accountId)
        Assert.DoesNotContain(info.RevenueAccounts, Function(a) a.Display = "Escrow")
        _service.DeleteReceiptAdjustmentType(without.ReceiptAdjustmentTypeId)
        Assert.Equal({"Overpaid"}, _service.GetReceiptAdjustmentTypes(New ReceiptAdjustmentTypeCriteria With {.IncludeInactive = True}).Select(Function(a) a.Name))
    End Sub

    <Fact>
    Public Sub Adjustments_ValidatedPostedTotalledAndVoided()
        Dim accountId = _AddAccount("Refunds")
        Dim adjustmentType As New ReceiptAdjustmentType With {.Name = "Refund", .AccountId = accountId}
        _service.SaveReceiptAdjustmentType(adjustmentType, True)
        Dim drawer As New CashDrawer With {.Name = "Adjustments drawer"}
        _service.SaveCashDrawer(drawer, True)
        Dim original = _SaveReceipt(_AddFeeStructure("Adjusted", _AddAccount("Adjusted fees")).FeeStructureId, "1")
        Dim info = _service.GetReceiptAdjustmentInitializationInfo(1)
        Assert.True(info.CanVoidOwnAdjustment AndAlso info.CanVoidOthersAdjustment)
        Assert.Contains(info.AdjustmentTypes, Function(a) a.Display = "Refund")
        Assert.Contains(info.CashDrawers, Function(c) c.Display = "Adjustments drawer")
        Dim adjustment As New AdjustmentReceipt With {.OriginalReceiptId = original.ReceiptId, .ReceiptAdjustmentTypeId = adjustmentType.ReceiptAdjustmentTypeId,
            .Amount = -4D, .PaymentTypeId = _service.GetCashPaymentTypeID()}
        Assert.Equal("CashDrawerId", _service.SaveReceiptAdjustment(adjustment, 1, "ws1").Single().PropertyName)
        Assert.Throws(Of ArgumentNullException)(Sub() _service.SaveReceiptAdjustment(Nothing, 1, "ws1"))
        adjustment.CashDrawerId = drawer.CashDrawerId
        Assert.Empty(_service.SaveReceiptAdjustment(adjustment, 1, "ws1"))
        Dim saved = _service.GetAdjustmentReceipt(adjustment.ReceiptId)
        Assert.Equal(original.ReceiptNumber, saved.OriginalReceiptNumber)
        Assert.Equal(drawer.CashDrawerId, saved.CashDrawerId)
        Dim period As New TransactionCriteria With {.StartDate = Date.Today, .EndDate = Date.Today.AddDays(1)}
        Assert.Equal(-4D, _service.GetAdjustmentTotal(period))
        Assert.Equal(-4D, _service.GetAccountsWithAdjustmentsOnlySummary(period).Single().AdjustmentTotal)
        Assert.Equal(original.ReceiptNumber, _service.GetVoidReceipt(adjustment.ReceiptId).VoidReceipt.OriginalReceiptNumber)
        _service.VoidAdjustmentAndRelatedTransactions(New VoidAdjustmentArgs With {.ReceiptId = adjustment.ReceiptId, .UserId = 1, .Reason = "Keyed twice"})
        Assert.True(_service.GetVoidReceipt(adjustment.ReceiptId).VoidReceipt.IsVoid)
        Assert.All(_service.GetReceiptTransactionsInfo(adjustment.ReceiptId), Sub(t) Assert.True(t.IsVoid))
        Assert.Equal(0D, _service.GetAdjustmentTotal(period))
    End Sub

    <Fact>
    Public Sub PrepaidAccounts_ReceiptsAndTransactions()
        Dim structureId = _AddFeeStructure("Prepaid", _AddAccount("Prepaid fees")).FeeStructureId
        Dim receipt = _SaveReceipt(structureId, "1", 77)
        Assert.True(_service.DoesPoaHaveReceipt(77))
        Assert.False(_service.DoesPoaHaveReceipt(78))
        _service.DeleteExistingPoaTransactions(77)
        Assert.Empty(_service.GetReceiptTransactionsInfo(receipt.ReceiptId).Where(Function(t) t.TransactionType = ReceiptTransactionTypes.Revenue))
    End Sub

    <Fact>
    Public Sub Lists_CustomReceiptsSourcesAndReturnMethods()
        Using context = _db.CreateContext()
            context.ReportDefinitions.AddRange(New ReportDefinition With {.Name = "Receipt A", .IsCustomReceipt = True, .IsActive = True},
                                               New ReportDefinition With {.Name = "Receipt old", .IsCustomReceipt = True, .IsActive = False})
            Dim source As New DocumentSource With {.Name = "Title company"}
            context.Sources.Add(source)
            context.SaveChanges()
            context.ReturnMethods.AddRange(New DocumentReturnMethod With {.SourceId = source.SourceId, .Name = "Mail", .PrintReturn = True},
                                           New DocumentReturnMethod With {.SourceId = source.SourceId, .Name = "Pick up"})
            context.CustomFieldGroups.Add(New CustomFieldGroup With {.Name = "Vitals"})
            context.SaveChanges()
        End Using
        Assert.Equal({"Receipt A"}, _service.GetActiveReportsCustomReceipts().Select(Function(r) r.Display))
        Assert.Equal({"", "Vitals"}, _service.GetCustomFieldGroupsForDropDown(True, "").Select(Function(g) g.Display))
        Dim sourceId = _service.GetSources().Single().SourceId
        Assert.Equal({"Mail", "Pick up"}, _service.GetReturnMethods(sourceId).Select(Function(m) m.Name))
        Assert.True(_service.GetReturnMethodPrintReturn("Title company", "Mail"))
        Assert.False(_service.GetReturnMethodPrintReturn("Title company", "Pick up"))
    End Sub
End Class
