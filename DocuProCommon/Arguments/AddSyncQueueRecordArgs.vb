Imports DocuProCommon.Enums

Namespace Arguments
    ''' <summary>
    ''' Identifies one record by county key, SyncRecordTypes value and integer id.
    ''' </summary>
    Public Class AddSyncQueueRecordArgs
        Public Property CountyKey As String
        Public Property RecordType As SyncRecordTypes
        Public Property RecordId As Integer
    End Class
End Namespace
