Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore
Imports Xunit

''' <summary>
''' Each test uses its own document ids (101–103, 201), so rows left by one test do not change
''' another test's counts. xUnit shares one DatabaseFixture across every test in this class.
''' </summary>
Public Class WorkflowServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As WorkflowService

    ''' <summary>
    ''' The fixture supplies the connection string, so the service under test and the helper's EF
    ''' context use the same database.
    ''' </summary>
    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New WorkflowService(db.ConnectionString)
    End Sub

    ' A schema with one task that user 1 may work and the documents waiting at it, the lowest id longest.
    Private Function _Schema(taskType As WorkflowTaskTypes, ParamArray documentIds As Integer()) As (Id As Integer, Task As Integer)
        Using context = _db.CreateContext()
            Dim schema = context.WorkflowSchemas.Add(New WorkflowSchemaEntity With {.Name = $"{taskType} flow", .WorkflowTaskType = taskType}).Entity
            ' The schema is saved first so its generated WorkflowSchemaId exists before the task
            ' refers to it.
            context.SaveChanges()
            Dim task = context.WorkflowTasks.Add(New WorkflowTask With {.WorkflowSchemaId = schema.WorkflowSchemaId, .Name = "Index"}).Entity
            context.SaveChanges()
            ' EF turns the interpolated values into parameters, and unnest expands the id array
            ' into one row per document. For 101, 102 and 103 the times are now plus 101, 102 and
            ' 103 minutes. With no ids, no state rows are inserted.
            context.Database.ExecuteSql($"INSERT INTO workflow_task_users VALUES ({task.WorkflowTaskId}, 1);
                INSERT INTO document_workflow_states SELECT d, {task.WorkflowTaskId}, localtimestamp + d * interval '1 minute' FROM unnest({documentIds}) d")
            Return (schema.WorkflowSchemaId, task.WorkflowTaskId)
        End Using
    End Function

    <Fact>
    Public Sub TasksAndQueues()
        Dim task = _Schema(WorkflowTaskTypes.DocumentRecording, 101, 102, 103).Task
        Assert.Contains(_service.GetWorkflowTasks(New WorkflowTaskCriteria), Function(t) t.WorkflowTaskId = task)
        ' The helper grants only user 1, so user 2 is refused.
        Assert.Equal((True, False), (_service.UserHasAccess(task, 1), _service.UserHasAccess(task, 2)))
        Dim queue As New PendingWorkflowTasksCriteria With {.WorkflowTaskId = task}
        ' All three documents seeded by the helper wait at this task.
        Assert.Equal(3, _service.GetPendingTaskCount(queue))
        ' Document 101 is checked out; 102 is only the id of a checked-out receipt.
        Dim checkouts As New CheckoutService(_db.ConnectionString)
        checkouts.CheckOut(101, EventItemTypes.Document, 1, "", "")
        checkouts.CheckOut(102, EventItemTypes.Receipt, 1, "", "")
        ' 101 is skipped because it is checked out as a document. 102 is still returned, which
        ' shows the checkout check compares the item type as well as the id.
        Assert.Equal(102, _service.GetFirstAvailableDocumentIdForQueue(queue, New DocumentCheckoutCriteria))
    End Sub

    <Fact>
    Public Sub DocumentInWorkflow()
        Dim task = _Schema(WorkflowTaskTypes.DocumentRecording, 201).Task
        Dim document = Tuple.Create(201, "2026-201")
        Assert.Equal(task, _service.GetDocumentCurrentState(201).WorkflowTaskId)
        ' While the document sits at a task, removal raises no validation items.
        Assert.Empty(_service.GetWorkFlowRemovalValidationItems(document))
        _service.RemoveFromWorkFlow(201)
        ' The message uses the document number from the tuple's second item, not the id.
        Assert.Contains("2026-201 is not in the workflow", _service.GetWorkFlowRemovalValidationItems(document).Single().Message)
    End Sub

    <Fact>
    Public Sub Schemas()
        ' This schema has no documents and exists only so the eRecording filter has something to
        ' exclude.
        _Schema(WorkflowTaskTypes.DocumentRecording)
        Dim vendor = _Schema(WorkflowTaskTypes.eRecording).Id
        ' The blank item comes first with value 0, followed only by the eRecording schema.
        Assert.Equal({0, vendor}, _service.GetSchemasForDropDown(New WorkflowSchemaCriteria With {.WorkflowTaskTypeFilter = WorkflowTaskTypes.eRecording, .AddBlankItem = True}).Select(Function(i) i.Value))
        Dim instrument As New InstrumentEntity With {.Code = "EDEED", .Name = "eDeed", .ERecordingWorkflowSchemaId = vendor}
        Call New InstrumentService(_db.ConnectionString).SaveInstrument(New SaveInstrumentArgs With {.Instrument = instrument}, True)
        ' This relies on SaveInstrument filling InstrumentId on the entity that was passed in.
        Assert.Equal(vendor, _service.GetERecordingWorkflowSchemaEntityByInstrument(instrument.InstrumentId).WorkflowSchemaId)
    End Sub

    <Fact>
    Public Sub TaskOptionsAndConfidences()
        Dim task = _Schema(WorkflowTaskTypes.DocumentRecording).Task
        ' An option that was never saved reads as an empty string.
        Assert.Equal("", _service.GetTaskOptionValue("auto_advance", task))
        _service.SaveTaskOption(task, "auto_advance", "1")
        _service.SaveTaskOption(task, "auto_advance", "0")
        ' The second save replaces the first value rather than adding another one.
        Assert.Equal("0", _service.GetTaskOptionValue("auto_advance", task))
        ' The Grantor confidence of 90 comes from data this test does not insert.
        Assert.Equal(90, _service.GetAutoIndexConfidences().Single(Function(c) c.FieldName = "Grantor").Confidence)
    End Sub
End Class
