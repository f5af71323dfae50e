Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

Partial Public Class WorkflowProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The connection string is passed straight to ProcessorBase, and the methods below open each
    ''' context through CreateContext.
    ''' </summary>
    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Tasks And Queues "
    ''' <summary>
    ''' Orders by WorkflowSchemaId, then by Sequence, so each schema's tasks come together in step
    ''' order.
    ''' </summary>
    Public Function GetWorkflowTasks(criteria As WorkflowTaskCriteria) As List(Of WorkflowTask)
        Using context = CreateContext()
            Return context.WorkflowTasks.OrderBy(Function(t) t.WorkflowSchemaId).ThenBy(Function(t) t.Sequence).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Counts one per DocumentWorkflowState row at the task, whether or not the document is checked
    ''' out. GetFirstAvailableDocumentIdForQueue is the method that leaves checked-out documents
    ''' out.
    ''' </summary>
    Public Function GetPendingTaskCount(criteria As PendingWorkflowTasksCriteria) As Integer
        Using context = CreateContext()
            Return context.DocumentWorkflowStates.Count(Function(s) s.WorkflowTaskId = criteria.WorkflowTaskId)
        End Using
    End Function

    ' The document waiting longest that nobody has checked out.
    Public Function GetFirstAvailableDocumentIdForQueue(taskCriteria As PendingWorkflowTasksCriteria, checkoutCriteria As DocumentCheckoutCriteria) As Integer
        Using context = CreateContext()
            ' A checkout blocks a document only when its ItemType matches the criteria, so a
            ' checkout of another item type with the same id does not hide it. The DocumentId
            ' tie-break makes the choice stable when two entries share EnteredOn. With no match,
            ' FirstOrDefault gives 0, not Nothing.
            Return context.DocumentWorkflowStates.Where(Function(s) s.WorkflowTaskId = taskCriteria.WorkflowTaskId AndAlso
                Not context.Checkouts.Any(Function(c) c.ItemId = s.DocumentId AndAlso c.ItemType = checkoutCriteria.ItemType)).
                OrderBy(Function(s) s.EnteredOn).ThenBy(Function(s) s.DocumentId).Select(Function(s) s.DocumentId).FirstOrDefault()
        End Using
    End Function

    Public Function UserHasAccess(taskId As Integer, userId As Integer) As Boolean
        Using context = CreateContext()
            ' True only when a WorkflowTaskUsers row pairs this user with this task.
            Return context.WorkflowTaskUsers.Any(Function(u) u.WorkflowTaskId = taskId AndAlso u.UserId = userId)
        End Using
    End Function
#End Region
#Region " A Document In The Workflow "
    Public Function GetDocumentCurrentState(documentId As Integer) As DocumentWorkflowState
        Using context = CreateContext()
            ' Gives Nothing when the document has no workflow state.
            ' GetWorkFlowRemovalValidationItems relies on that to decide the document is not in
            ' the workflow.
            Return context.DocumentWorkflowStates.AsNoTracking().FirstOrDefault(Function(s) s.DocumentId = documentId)
        End Using
    End Function

    ''' <summary>
    ''' Item1 is the document id that is looked up; Item2 is only the text shown in the message. An
    ''' empty list means the document may be removed.
    ''' </summary>
    Public Function GetWorkFlowRemovalValidationItems(documentIds As Tuple(Of Integer, String)) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        If GetDocumentCurrentState(documentIds.Item1) Is Nothing Then items.Add(New ValidationItem("DocumentId", $"Document {documentIds.Item2} is not in the workflow."))
        Return items
    End Function

    Public Sub RemoveFromWorkFlow(documentId As Integer)
        Using context = CreateContext()
            ' ExecuteDelete sends the delete to the database without loading entities or calling
            ' SaveChanges. It removes every state row of the document, and does nothing when there
            ' is none.
            context.DocumentWorkflowStates.Where(Function(s) s.DocumentId = documentId).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Schemas "
    Public Function GetSchemasForDropDown(criteria As WorkflowSchemaCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim taskType = criteria.WorkflowTaskTypeFilter.GetValueOrDefault()
            ' When the filter is None, the first condition holds for each row, so all schemas are
            ' listed. Otherwise only schemas of that task type are listed.
            Dim items = context.WorkflowSchemas.Where(Function(s) taskType = WorkflowTaskTypes.None OrElse s.WorkflowTaskType = taskType).OrderBy(Function(s) s.Name).
                Select(Function(s) New StandardComboBoxItem With {.Value = s.WorkflowSchemaId, .Display = s.Name}).ToList()
            ' The blank item goes in after sorting, at index 0 with value 0, so it always heads
            ' the name-ordered list.
            If criteria.AddBlankItem Then items.Insert(0, New StandardComboBoxItem(0, ""))
            Return items
        End Using
    End Function

    Public Function GetWorkflowSchemaEntityByInstrument(instrumentID As Integer) As WorkflowSchemaEntity
        Using context = CreateContext()
            ' ids is not run here; it becomes a subquery of the Contains below. An unknown
            ' instrument, or one whose id matches no schema, gives Nothing.
            Dim ids = context.Instruments.Where(Function(i) i.InstrumentId = instrumentID).Select(Function(i) i.ERecordingWorkflowSchemaId)
            Return context.WorkflowSchemas.AsNoTracking().FirstOrDefault(Function(s) ids.Contains(s.WorkflowSchemaId))
        End Using
    End Function
#End Region
#Region " Options And Confidences "
    Public Sub SaveTaskOption(taskID As Integer, optionKey As String, optionValue As String)
        Using context = CreateContext()
            ' Find takes the key values in the order (task id, option key). If the row is missing,
            ' a new one is added and its Entity is taken, so one SaveChanges either updates or
            ' inserts. For example, saving ("color", "red") twice for task 3 leaves one row
            ' holding "red".
            Dim row = If(context.WorkflowTaskOptions.Find(taskID, optionKey), context.WorkflowTaskOptions.Add(New WorkflowTaskOption With {.WorkflowTaskId = taskID, .OptionKey = optionKey}).Entity)
            row.OptionValue = optionValue
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetTaskOptionValue(optionKey As String, taskId As Integer) As String
        Using context = CreateContext()
            ' A missing option and an empty value both come back as "", so callers cannot tell
            ' them apart.
            Return If(context.WorkflowTaskOptions.Find(taskId, optionKey)?.OptionValue, "")
        End Using
    End Function

    Public Function GetAutoIndexConfidences() As List(Of AutoIndexConfidence)
        Using context = CreateContext()
            Return context.AutoIndexConfidences.OrderBy(Function(c) c.FieldName).ToList()
        End Using
    End Function
#End Region
End Class
