Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class PrintQueueServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    ''' <summary>
    ''' The fixture and the service are both declared on this one line.
    ''' </summary>
    Private ReadOnly _db As DatabaseFixture, _service As PrintQueueService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New PrintQueueService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub Queues()
        Dim queue As New PrintQueueEntity With {.UserId = 1, .Workstation = "ws1", .Items = {New PrintQueueItemEntity With {.DocumentId = 7}}.ToList()}
        ' The queue and its one item are saved together, which fills in PrintQueueId for the
        ' checks below.
        _service.SavePrintQueueEntity(queue)
        ' The open queue is found by user and workstation; the item is read back from it so its
        ' saved id is known.
        Dim open = _service.GetOpenPrintQueueEntity(1, "ws1"), item = open.Items.Single()
        item.Fee = 3.5D
        ' The item fee is updated on its own, apart from its queue.
        _service.UpdatePrintQueueItem(item)
        open.CustomerName = "Doe"
        _service.UpdatePrintQueueEntity(open)
        Dim listed = _service.GetPrintQueues(New PrintQueueCriteria With {.Workstation = "ws1"}).Single()
        ' The total, 3.5, comes from the single item's fee, and document 7 is linked to exactly
        ' one queue item.
        Assert.Equal(("Doe", 3.5D, 1), (listed.CustomerName, _service.GetPrintQueueTotal(queue.PrintQueueId), _service.GetPrintQueueItemsRelatedToDocument(7).Count))
        listed.IsOpen = False
        _service.UpdatePrintQueue(listed)
        ' A closed queue is no longer returned as the open one, so the lookup gives Nothing.
        Assert.Null(_service.GetOpenPrintQueueEntity(1, "ws1"))
        ' The item is deleted before its queue, leaving the queue empty.
        _service.DeletePrintQueueItem(item)
        Assert.Empty(_service.GetPrintQueueItems(queue.PrintQueueId))
        _service.DeletePrintQueue(queue.PrintQueueId)
        ' Reading a deleted queue by id gives Nothing rather than an error.
        Assert.Null(_service.GetPrintQueue(queue.PrintQueueId))
    End Sub

    <Fact>
    Public Sub Fees()
        ' Options point the public printing department 4 and instrument 9 at fee structure 5,
        ' whose formula uses the P and X inputs; the three statements run in one call.
        _db.CreateContext().Database.ExecuteSql($"INSERT INTO options (option_key, option_value) VALUES ('public_printing_department', '4'), ('public_printing_instrument', '9');
            INSERT INTO department_instruments (department_id, instrument_id, fee_structure_id) VALUES (4, 9, 5);
            INSERT INTO fee_items (fee_structure_id, formula) VALUES (5, '1 + P * 0.25 + X')")
        ' Three pages and two copies must price at 3.5 under that formula.
        Assert.Equal(3.5D, _service.CalculatePublicPrintingFeesForPrintJob(New DocuProCommon.Arguments.CalculatePublicPrintingFeeArgs With {.Pages = 3, .Copies = 2}))
    End Sub
End Class
