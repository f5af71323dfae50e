Imports DocuProCommon.Entities
Imports Microsoft.EntityFrameworkCore

''' <summary>Where the documents of a receipt item go back to: one row for each receipt item.</summary>
Partial Public Class ReceiptItemReturnToProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Return-Tos "
    Public Function AddReceiptItemReturnTo(returnEntity As ReceiptItemReturnToEntity) As Integer
        Using context = CreateContext()
            ' Add inserts the row, and SaveChanges fills in its generated key.
            context.ReceiptItemReturnTos.Add(returnEntity)
            context.SaveChanges()
            ' The returned value is that new key.
            Return returnEntity.ReceiptItemReturnToId
        End Using
    End Function

    Public Function GetByReceiptItemId(receiptItemId As Integer) As ReceiptItemReturnToEntity
        Using context = CreateContext()
            ' The result is Nothing when the receipt item has no return-to.
            Return context.ReceiptItemReturnTos.AsNoTracking().FirstOrDefault(Function(r) r.ReceiptItemId = receiptItemId)
        End Using
    End Function

    ' Fails when the entity's receipt item has no return-to.
    Public Sub UpdateReceiptItemReturnTo(returnEntity As ReceiptItemReturnToEntity)
        Using context = CreateContext()
            ' The caller's id is replaced by the stored row's id, so the entity only needs
            ' ReceiptItemId. Single also fails when two rows share the receipt item.
            returnEntity.ReceiptItemReturnToId = context.ReceiptItemReturnTos.Where(Function(r) r.ReceiptItemId = returnEntity.ReceiptItemId).
                Select(Function(r) r.ReceiptItemReturnToId).Single()
            ' Update marks the entity Modified, so every column is written from the caller's
            ' values.
            context.ReceiptItemReturnTos.Update(returnEntity)
            context.SaveChanges()
        End Using
    End Sub

    Public Sub DeleteReceiptItemReturnTo(receiptItemId As Integer)
        Using context = CreateContext()
            ' Nothing happens when the receipt item has no return-to.
            context.ReceiptItemReturnTos.Where(Function(r) r.ReceiptItemId = receiptItemId).ExecuteDelete()
        End Using
    End Sub
#End Region
End Class
