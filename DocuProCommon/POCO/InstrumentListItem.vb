Namespace POCO
    Public Class InstrumentListItem
        Public Property InstrumentId As Integer
        Public Property Name As String
        Public Property Code As String
        Public Property Active As Boolean
        Public Property IsDocumentType As Boolean
        ''' <summary>
        ''' The nullable ids may be Nothing, so an instrument can lack a book type, workflow schema,
        ''' eRecording schema or custom field group.
        ''' </summary>
        Public Property BookTypeId As Integer?
        ''' <summary>
        ''' UseAutoBook is its own flag, separate from BookType.AutoBook.
        ''' </summary>
        Public Property UseAutoBook As Boolean
        Public Property WorkflowSchemaId As Integer?
        Public Property ERecordingWorkflowSchemaId As Integer?
        Public Property CustomFieldGroupId As Integer?
    End Class
End Namespace
