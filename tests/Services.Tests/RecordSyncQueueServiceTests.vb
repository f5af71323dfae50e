Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class RecordSyncQueueServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As RecordSyncQueueService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New RecordSyncQueueService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub Queue_PopulateAddListCheckRemoveAndLog()
        Using context = _db.CreateContext()
            ' ExecuteSql sends the interpolated Now as parameters; both documents share that date.
            context.Database.ExecuteSql($"INSERT INTO documents (document_id, document_number, last_modified_date) VALUES (501, 'A-1', {Now}), (502, 'B-1', {Now})")
            context.Database.ExecuteSql($"INSERT INTO images (image_id, document_id, page_number) VALUES (601, 501, 1), (602, 501, 2)")
        End Using
        ' A changed image is queued with its document; an unchanged one is not.
        Call New ImageService(_db.ConnectionString).UpdateLastModifiedDateToNow(501, 1)
        ' The "A*" filter matches A-1 only, so document 501 and its changed image 601 are queued,
        ' two records in all.
        Assert.Equal(2, _service.PopulateRecordSyncQueue(New iDocExportCriteria With {.CountyKey = "kent", .DocumentNumberFilter = "A*"}).Count)
        ' Populating without a filter adds document 502; 501 and image 601 are not queued twice,
        ' as each appears once below.
        _service.PopulateRecordSyncQueue(New iDocExportCriteria With {.CountyKey = "kent"})
        ' Image 9 is added twice on purpose.
        For i = 1 To 2
            _service.AddQueueRecord(New AddSyncQueueRecordArgs With {.CountyKey = "kent", .RecordType = SyncRecordTypes.Image, .RecordId = 9})
        Next
        Dim queued = _service.GetRecordSyncQueueProcessArgs("kent", False)
        ' The two image 9 records come back as one entry whose QueueRecordIds hold both.
        Assert.Equal({"Document 501", "Image 601", "Document 502", "Image 9"}, queued.Select(Function(q) $"{q.RecordType} {q.RecordId}"))
        ' The last two entries are marked checked by their record ids, so no record object is
        ' passed.
        _service.MarkItemAsChecked(Nothing, queued(3).QueueRecordIds.Concat(queued(2).QueueRecordIds).ToList(), "sent")
        Using context = _db.CreateContext()
            ' The record is found through a separate context and passed as an entity.
            _service.DeleteQueueRecord(context.RecordSyncQueues.Find(queued(0).QueueRecordIds(0)))
        End Using
        _service.RemoveRecords(queued(1).QueueRecordIds)
        ' With the checked entries and the two removed ones gone, nothing is left to process.
        Assert.Empty(_service.GetRecordSyncQueueProcessArgs("kent", False))
        ' The unique marker picks out this test's lines in the shared log file.
        Dim marker As String = Guid.NewGuid().ToString("N")
        _service.WriteEventLog("off " & marker, EventLogEntryType.Warning, False)
        _service.WriteEventLog("on " & marker, EventLogEntryType.Warning, True)
        ' Only one line holds the marker, so the call with False writes nothing to the file, and
        ' the one with True writes its level.
        Assert.Contains("Warning", File.ReadAllLines(Processors.EventLogFile.FilePath).Single(Function(l) l.Contains(marker)))
    End Sub
End Class
