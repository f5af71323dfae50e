Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports Microsoft.EntityFrameworkCore

Partial Public Class RecordSyncQueueProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Queue "
    ''' <summary>
    ''' No check is made for an existing row, so calling this twice queues the record twice;
    ''' GetRecordSyncQueueProcessArgs later merges such rows into one item.
    ''' </summary>
    Public Sub AddQueueRecord(args As AddSyncQueueRecordArgs)
        Using context = CreateContext()
            context.RecordSyncQueues.Add(New RecordSyncQueueEntity With {.CountyKey = args.CountyKey, .RecordType = args.RecordType, .RecordId = args.RecordId})
            context.SaveChanges()
        End Using
    End Sub

    ' Queues the filter's documents, and their images, changed since the county's last export and not queued yet
    ' (record type 0 is a document, 3 an image), and returns the county's unchecked queue.
    Public Function PopulateRecordSyncQueue(criteria As iDocExportCriteria) As List(Of RecordSyncQueueProcessArgs)
        Dim county As String = criteria.CountyKey
        Using context = CreateContext()
            ' EF Core sends the interpolated values as parameters. The cutoff is the county's
            ' latest sync_date, or '-infinity' when it has no history, so then every dated row
            ' qualifies. Images compare only last_modified_date, so an image with a null date is
            ' never picked. NOT EXISTS skips records already waiting unchecked, while checked ones
            ' can be queued again.
            context.Database.ExecuteSql($"INSERT INTO record_sync_queues (county_key, record_type, record_id) SELECT {county}, r.record_type, r.record_id
                FROM (SELECT 0 AS record_type, document_id AS record_id, document_id, coalesce(last_modified_date, record_date) AS changed FROM documents
                UNION ALL SELECT 3, image_id, document_id, last_modified_date FROM images) r JOIN documents d ON d.document_id = r.document_id
                WHERE r.changed > coalesce((SELECT max(sync_date) FROM i_doc_sync_histories WHERE county_key = {county}), '-infinity')
                AND coalesce(d.document_number, '') LIKE {iDocExportProcessor.LikePattern(criteria.DocumentNumberFilter)} AND NOT EXISTS (SELECT 1 FROM record_sync_queues q
                WHERE q.county_key = {county} AND NOT q.is_checked AND q.record_type = r.record_type AND q.record_id = r.record_id) ORDER BY r.record_type, r.record_id")
        End Using
        ' Logging is off here, and the result includes every unchecked row for the county, not
        ' only those just inserted.
        Return GetRecordSyncQueueProcessArgs(county, False)
    End Function

    ' The unchecked records queued for the county, one item for each record.
    Public Function GetRecordSyncQueueProcessArgs(countyKey As String, enableLogging As Boolean) As List(Of RecordSyncQueueProcessArgs)
        Using context = CreateContext()
            ' Rows are sorted by queue id before grouping, and the grouping runs in memory after
            ' AsEnumerable. Groups therefore follow each record's earliest queue id, and
            ' QueueRecordIds ascend. For example, rows 5 (type 0, id 10), 7 (type 3, id 4) and 9
            ' (type 0, id 10) give two items: (0, 10) with [5, 9], then (3, 4) with [7].
            Dim args = context.RecordSyncQueues.Where(Function(q) q.CountyKey = countyKey AndAlso Not q.IsChecked).OrderBy(Function(q) q.RecordSyncQueueId).AsEnumerable().
                GroupBy(Function(q) (q.RecordType, q.RecordId)).Select(Function(g) New RecordSyncQueueProcessArgs With {
                .CountyKey = countyKey, .RecordType = g.Key.RecordType, .RecordId = g.Key.RecordId, .QueueRecordIds = g.Select(Function(q) q.RecordSyncQueueId).ToList()}).ToList()
            ' The count is of distinct records, not queue rows, so duplicates queued for the same
            ' record are counted once.
            WriteEventLog($"{args.Count} records are queued for {countyKey}.", EventLogEntryType.Information, enableLogging)
            Return args
        End Using
    End Function

    Public Sub MarkItemAsChecked(recordSyncQueueEntity As RecordSyncQueueEntity, queueRecordIds As List(Of Integer), message As String)
        ' The list is copied so that the Add below leaves the caller's list unchanged. A null list
        ' counts as empty, and if both arguments are Nothing no row is updated.
        Dim ids As New List(Of Integer)(If(queueRecordIds, New List(Of Integer)))
        If recordSyncQueueEntity IsNot Nothing Then ids.Add(recordSyncQueueEntity.RecordSyncQueueId)
        Using context = CreateContext()
            ' ExecuteUpdate runs a single UPDATE in the database without change tracking, so no
            ' SaveChanges is needed.
            context.RecordSyncQueues.Where(Function(q) ids.Contains(q.RecordSyncQueueId)).ExecuteUpdate(Sub(s) s.SetProperty(Function(q) q.IsChecked, True).SetProperty(Function(q) q.Message, message))
        End Using
    End Sub

    Public Sub RemoveRecords(queueRecordIds As List(Of Integer))
        Using context = CreateContext()
            ' This is a direct DELETE in the database; an empty list removes nothing.
            context.RecordSyncQueues.Where(Function(q) queueRecordIds.Contains(q.RecordSyncQueueId)).ExecuteDelete()
        End Using
    End Sub

    Public Sub DeleteQueueRecord(queueRecord As RecordSyncQueueEntity)
        ' queueRecord must not be Nothing, since reading its id would throw.
        RemoveRecords(New List(Of Integer) From {queueRecord.RecordSyncQueueId})
    End Sub

    Public Sub WriteEventLog(message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)
        EventLogFile.Write("DocuPro Record Sync", message, entryType, isLoggingEnabled)
    End Sub
#End Region
End Class
