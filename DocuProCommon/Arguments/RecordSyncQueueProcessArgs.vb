Imports DocuProCommon.Enums

Namespace Arguments
    Public Class RecordSyncQueueProcessArgs
        Public Property CountyKey As String
        Public Property RecordType As SyncRecordTypes
        Public Property RecordId As Integer
        ''' <summary>
        ''' Not initialized, so it is Nothing until a caller assigns it; the other three fields
        ''' mirror AddSyncQueueRecordArgs.
        ''' </summary>
        Public Property QueueRecordIds As List(Of Integer)
    End Class
End Namespace
