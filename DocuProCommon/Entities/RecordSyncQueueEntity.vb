Imports DocuProCommon.Enums

Namespace Entities
    ''' <summary>
    ''' The same county, type and id as AddSyncQueueRecordArgs, plus a queue id, a checked flag and
    ''' a message.
    ''' </summary>
    Public Class RecordSyncQueueEntity
        Public Property RecordSyncQueueId As Integer
        Public Property CountyKey As String
        Public Property RecordType As SyncRecordTypes
        Public Property RecordId As Integer
        Public Property IsChecked As Boolean
        Public Property Message As String
    End Class
End Namespace
