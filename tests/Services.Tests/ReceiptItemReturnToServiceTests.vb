Imports DocuProCommon.Entities
Imports Xunit

Public Class ReceiptItemReturnToServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _service As ReceiptItemReturnToService

    Public Sub New(db As DatabaseFixture)
        _service = New ReceiptItemReturnToService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub ReturnTo_AddGetUpdateDeleteByReceiptItem()
        ' Adding returns the new row id.
        Dim id = _service.AddReceiptItemReturnTo(New ReceiptItemReturnToEntity With {.ReceiptItemId = 5, .Name = "Smith Title"})
        Assert.Equal(id, _service.GetByReceiptItemId(5).ReceiptItemReturnToId)
        ' No id is set on this entity, so the update finds its row by ReceiptItemId alone.
        _service.UpdateReceiptItemReturnTo(New ReceiptItemReturnToEntity With {.ReceiptItemId = 5, .Name = "Jones Title"})
        Assert.Equal("Jones Title", _service.GetByReceiptItemId(5).Name)
        ' Updating a receipt item that has no row throws InvalidOperationException instead of
        ' adding one.
        Assert.Throws(Of InvalidOperationException)(Sub() _service.UpdateReceiptItemReturnTo(New ReceiptItemReturnToEntity With {.ReceiptItemId = 6}))
        ' Deleting also goes by receipt item id, after which the lookup gives Nothing.
        _service.DeleteReceiptItemReturnTo(5)
        Assert.Null(_service.GetByReceiptItemId(5))
    End Sub
End Class
