Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' The workflow: schemas and their tasks, the queue of documents waiting at each task, who may work
''' a task, task options, and the auto-index confidences.
''' </summary>
Partial Public Class WorkflowProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Tasks And Queues "
    Public Function GetWorkflowTasks(criteria As WorkflowTaskCriteria) As List(Of WorkflowTask)
        Using context = CreateContext()
            Dim query = context.WorkflowTasks.AsNoTracking()
            If criteria.WorkflowSchemaId.HasValue Then
                Dim schemaId As Integer = criteria.WorkflowSchemaId.Value
                query = query.Where(Function(t) t.WorkflowSchemaId = schemaId)
            End If
            If criteria.UserId.HasValue Then
                Dim userId As Integer = criteria.UserId.Value
                query = query.Where(Function(t) context.WorkflowTaskUsers.Any(Function(u) u.WorkflowTaskId = t.WorkflowTaskId AndAlso u.UserId = userId))
            End If
            Return query.OrderBy(Function(t) t.WorkflowSchemaId).ThenBy(Function(t) t.Sequence).ThenBy(Function(t) t.WorkflowTaskId).ToList()
        End Using
    End Function

    ''' <summary>How many documents wait in the queue.</summary>
    Public Function GetPendingTaskCount(criteria As PendingWorkflowTasksCriteria) As Integer
        Using context = CreateContext()
            Return _PendingStates(context, criteria).Count()
        End Using
    End Function

    ''' <summary>The document that has waited longest in the queue and that nobody has checked out; 0 when there is none.</summary>
    Public Function GetFirstAvailableDocumentIdForQueue(taskCriteria As PendingWorkflowTasksCriteria, checkoutCriteria As DocumentCheckoutCriteria) As Integer
        Using context = CreateContext()
            Dim itemType As Integer = checkoutCriteria.ItemType
            ' The checkouts table belongs to the checkout jobs; it is read here by its columns alone.
            Dim checkedOut = context.Database.SqlQuery(Of Integer)($"SELECT item_id AS ""Value"" FROM checkouts WHERE item_type = {itemType}")
            Return _PendingStates(context, taskCriteria).Where(Function(s) Not checkedOut.Contains(s.DocumentId)).
                OrderBy(Function(s) s.EnteredOn).ThenBy(Function(s) s.DocumentId).Select(Function(s) s.DocumentId).FirstOrDefault()
        End Using
    End Function

    Public Function UserHasAccess(taskId As Integer, userId As Integer) As Boolean
        Using context = CreateContext()
            Return context.WorkflowTaskUsers.Any(Function(u) u.WorkflowTaskId = taskId AndAlso u.UserId = userId)
        End Using
    End Function
#End Region
#Region " A Document In The Workflow "
    ''' <summary>The task the document waits at; Nothing when it is not in the workflow.</summary>
    Public Function GetDocumentCurrentState(documentId As Integer) As DocumentWorkflowState
        Using context = CreateContext()
            Dim state = context.DocumentWorkflowStates.AsNoTracking().FirstOrDefault(Function(s) s.DocumentId = documentId)
            If state IsNot Nothing Then state.TaskName = context.WorkflowTasks.Where(Function(t) t.WorkflowTaskId = state.WorkflowTaskId).Select(Function(t) t.Name).FirstOrDefault()
            Return state
        End Using
    End Function

    ''' <summary>Why the document (its id and its number, for the message) can't be taken out of the workflow.</summary>
    Public Function GetWorkFlowRemovalValidationItems(documentIds As Tuple(Of Integer, String)) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            If Not context.DocumentWorkflowStates.Any(Function(s) s.DocumentId = documentIds.Item1) Then
                items.Add(New ValidationItem("DocumentId", $"Document {documentIds.Item2} is not in the workflow."))
            End If
        End Using
        Return items
    End Function

    Public Sub RemoveFromWorkFlow(documentId As Integer)
        Using context = CreateContext()
            context.DocumentWorkflowStates.Where(Function(s) s.DocumentId = documentId).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Schemas "
    Public Function GetSchemasForDropDown(criteria As WorkflowSchemaCriteria) As List(Of StandardComboBoxItem)
        Using context = CreateContext()
            Dim query = context.WorkflowSchemas.AsQueryable()
            If criteria.WorkflowTaskTypeFilter.HasValue Then
                Dim taskType = criteria.WorkflowTaskTypeFilter.Value
                query = query.Where(Function(s) s.WorkflowTaskType = taskType)
            End If
            Dim items = query.OrderBy(Function(s) s.Name).Select(Function(s) New StandardComboBoxItem With {.Value = s.WorkflowSchemaId, .Display = s.Name}).ToList()
            If criteria.AddBlankItem Then items.Insert(0, New StandardComboBoxItem(0, String.Empty))
            Return items
        End Using
    End Function

    ''' <summary>The eRecording schema that the instrument uses; Nothing when it has none.</summary>
    Public Function GetWorkflowSchemaEntityByInstrument(instrumentID As Integer) As WorkflowSchemaEntity
        Using context = CreateContext()
            Dim schemaId = context.Instruments.Where(Function(i) i.InstrumentId = instrumentID).Select(Function(i) i.ERecordingWorkflowSchemaId).FirstOrDefault()
            If Not schemaId.HasValue Then Return Nothing
            Return context.WorkflowSchemas.AsNoTracking().FirstOrDefault(Function(s) s.WorkflowSchemaId = schemaId.Value)
        End Using
    End Function
#End Region
#Region " Options And Confidences "
    Public Sub SaveTaskOption(taskID As Integer, optionKey As String, optionValue As String)
        Using context = CreateContext()
            Dim row = context.WorkflowTaskOptions.Find(taskID, optionKey)
            If row Is Nothing Then
                row = New WorkflowTaskOption With {.WorkflowTaskId = taskID, .OptionKey = optionKey}
                context.WorkflowTaskOptions.Add(row)
            End If
            row.OptionValue = optionValue
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>The task's value for the key; empty when it has none.</summary>
    Public Function GetTaskOptionValue(optionKey As String, taskId As Integer) As String
        Using context = CreateContext()
            Return If(context.WorkflowTaskOptions.Find(taskId, optionKey)?.OptionValue, String.Empty)
        End Using
    End Function

    Public Function GetAutoIndexConfidences() As List(Of AutoIndexConfidence)
        Using context = CreateContext()
            Return context.AutoIndexConfidences.AsNoTracking().OrderBy(Function(c) c.FieldName).ToList()
        End Using
    End Function
#End Region
#Region " Private Methods "
    Private Shared Function _PendingStates(context As DocuProContext, criteria As PendingWorkflowTasksCriteria) As IQueryable(Of DocumentWorkflowState)
        Dim query = context.DocumentWorkflowStates.AsNoTracking()
        If criteria.WorkflowTaskId.HasValue Then
            Dim taskId As Integer = criteria.WorkflowTaskId.Value
            query = query.Where(Function(s) s.WorkflowTaskId = taskId)
        End If
        If criteria.WorkflowSchemaId.HasValue Then
            Dim schemaId As Integer = criteria.WorkflowSchemaId.Value
            query = query.Where(Function(s) context.WorkflowTasks.Any(Function(t) t.WorkflowTaskId = s.WorkflowTaskId AndAlso t.WorkflowSchemaId = schemaId))
        End If
        Return query
    End Function
#End Region
End Class
