Imports DocuProCommon.Enums

Namespace Arguments
    ''' <summary>One record to sync, with the ids of the queue rows that asked for it.</summary>
    Public Class RecordSyncQueueProcessArgs
        Public Property CountyKey As String
        Public Property RecordType As SyncRecordTypes
        Public Property RecordId As Integer
        Public Property QueueRecordIds As List(Of Integer)
    End Class
End Namespace
