Namespace Entities
    ''' <summary>
    ''' One instrument's settings: identity, which tabs to show, book and workflow links, and its
    ''' groups.
    ''' </summary>
    Public Class InstrumentEntity
        Public Property InstrumentId As Integer
        Public Property Name As String
        Public Property Code As String
        Public Property Active As Boolean
        Public Property IsDocumentType As Boolean
        ''' <summary>
        ''' Each Show flag defaults to False until set.
        ''' </summary>
        Public Property ShowMainTab As Boolean
        Public Property ShowNotesTab As Boolean
        Public Property ShowFeeTab As Boolean
        Public Property ShowRelatingTab As Boolean
        Public Property ShowLegalsTab As Boolean
        Public Property ShowExtendedTab As Boolean
        Public Property ShowAssessorTab As Boolean
        Public Property ShowCollateralTab As Boolean
        ''' <summary>
        ''' BookTypeId and the workflow, e-recording workflow and custom field group ids are all
        ''' nullable.
        ''' </summary>
        Public Property BookTypeId As Integer?
        Public Property UseAutoBook As Boolean
        Public Property WorkflowSchemaId As Integer?
        Public Property ERecordingWorkflowSchemaId As Integer?
        Public Property CustomFieldGroupId As Integer?
        ''' <summary>
        ''' Created empty with each instrument, so it is never Nothing on a new instance.
        ''' </summary>
        Public Property InstrumentGroups As New List(Of InstrumentGroupEntity)
    End Class
End Namespace
