Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Namespace Data
Partial Public Class DocuProContext
#Region " Receipts Sets "
    ''' <summary>
    ''' Receipts and ReceiptItems become the tables receipts and receipt_items. DocumentProcessor
    ''' reads these in raw SQL through receipt_id, receipt_number and document_id.
    ''' </summary>
    Public Property Receipts As DbSet(Of ReceiptEntity)
    Public Property ReceiptItems As DbSet(Of ReceiptItemEntity)
    Public Property ReceiptInputs As DbSet(Of ReceiptInputEntity)
    ''' <summary>
    ''' A receipt item's Fees are rows of FeeItemAsReceiptItem, stored under this set's name in
    ''' receipt_item_fees.
    ''' </summary>
    Public Property ReceiptItemFees As DbSet(Of FeeItemAsReceiptItem)
    Public Property ReceiptTransactions As DbSet(Of ReceiptTransactionEntity)
    Public Property EventLogReceiptDetails As DbSet(Of EventLogReceiptDetailsEntity)
    Public Property FeeStructures As DbSet(Of FeeStructure)
    Public Property FeeItems As DbSet(Of FeeItem)
    Public Property FeeInputs As DbSet(Of FeeInput)
    ''' <summary>
    ''' Account needs no mapping below because AccountId follows the type-name-plus-Id convention.
    ''' </summary>
    Public Property Accounts As DbSet(Of Account)
    Public Property PaymentTypes As DbSet(Of PaymentType)
    Public Property CashDrawers As DbSet(Of CashDrawer)
    Public Property ReceiptAdjustmentTypes As DbSet(Of ReceiptAdjustmentType)
    Public Property CustomFieldGroups As DbSet(Of CustomFieldGroup)
    Public Property CustomFields As DbSet(Of CustomField)
    Public Property ReceiptItemReturnTos As DbSet(Of ReceiptItemReturnToEntity)
#End Region

    Private Sub _ConfigureReceipts(modelBuilder As ModelBuilder)
        modelBuilder.Entity(Of ReceiptEntity)().HasKey(Function(x) x.ReceiptId)
        ' Items and Transactions each hang on the receipt by ReceiptId, one way only, so the child
        ' types have no navigation back to the receipt.
        modelBuilder.Entity(Of ReceiptEntity)().HasMany(Function(x) x.Items).WithOne().HasForeignKey(Function(x) x.ReceiptId)
        modelBuilder.Entity(Of ReceiptEntity)().HasMany(Function(x) x.Transactions).WithOne().HasForeignKey(Function(x) x.ReceiptId)
        modelBuilder.Entity(Of ReceiptItemEntity)().HasKey(Function(x) x.ReceiptItemId)
        modelBuilder.Entity(Of ReceiptItemEntity)().HasMany(Function(x) x.Inputs).WithOne().HasForeignKey(Function(x) x.ReceiptItemId)
        ' Inputs and Fees hang on the item by ReceiptItemId in the same way. FeeItemAsReceiptItem
        ' then needs its key ReceiptItemFeeId named because that key doesn't follow the type name.
        modelBuilder.Entity(Of ReceiptItemEntity)().HasMany(Function(x) x.Fees).WithOne().HasForeignKey(Function(x) x.ReceiptItemId)
        modelBuilder.Entity(Of FeeItemAsReceiptItem)().HasKey(Function(x) x.ReceiptItemFeeId)
        modelBuilder.Entity(Of ReceiptInputEntity)().HasKey(Function(x) x.ReceiptInputId)
        modelBuilder.Entity(Of ReceiptTransactionEntity)().HasKey(Function(x) x.ReceiptTransactionId)
        ' The key EventLogReceiptDetailId differs from the type name, so it is named explicitly
        ' like the others.
        modelBuilder.Entity(Of EventLogReceiptDetailsEntity)().HasKey(Function(x) x.EventLogReceiptDetailId)
        modelBuilder.Entity(Of ReceiptItemReturnToEntity)().HasKey(Function(x) x.ReceiptItemReturnToId)
    End Sub
End Class
End Namespace
