Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data
Imports Xunit

Public Class WorkflowServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As WorkflowService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New WorkflowService(db.ConnectionString)
    End Sub

    ''' <summary>A schema with two tasks in order; returns the schema and the two task ids.</summary>
    Private Function _AddSchema(name As String, taskType As WorkflowTaskTypes) As (SchemaId As Integer, First As Integer, Second As Integer)
        Using context = _db.CreateContext()
            Dim schema As New WorkflowSchemaEntity With {.Name = name, .WorkflowTaskType = taskType}
            context.WorkflowSchemas.Add(schema)
            context.SaveChanges()
            Dim second As New WorkflowTask With {.WorkflowSchemaId = schema.WorkflowSchemaId, .Name = name & " Verify", .Sequence = 2}
            Dim first As New WorkflowTask With {.WorkflowSchemaId = schema.WorkflowSchemaId, .Name = name & " Index", .Sequence = 1}
            context.WorkflowTasks.AddRange(second, first)
            context.SaveChanges()
            Return (schema.WorkflowSchemaId, first.WorkflowTaskId, second.WorkflowTaskId)
        End Using
    End Function

    ''' <summary>Puts documents in the queue of a task, the first given having waited longest.</summary>
    Private Sub _Enqueue(taskId As Integer, ParamArray documentIds As Integer())
        Using context = _db.CreateContext()
            For index As Integer = 0 To documentIds.Length - 1
                context.DocumentWorkflowStates.Add(New DocumentWorkflowState With {.DocumentId = documentIds(index), .WorkflowTaskId = taskId, .EnteredOn = Now.AddMinutes(index - 60)})
            Next
            context.SaveChanges()
        End Using
    End Sub

    <Fact>
    Public Sub TasksAndQueues_OrderCountFirstAvailableAndAccess()
        Dim schema = _AddSchema("Deeds", WorkflowTaskTypes.DocumentRecording)
        Using context = _db.CreateContext()
            context.WorkflowTaskUsers.Add(New WorkflowTaskUser With {.WorkflowTaskId = schema.Second, .UserId = 1})
            context.SaveChanges()
        End Using
        Assert.Equal({schema.First, schema.Second}, _service.GetWorkflowTasks(New WorkflowTaskCriteria With {.WorkflowSchemaId = schema.SchemaId}).Select(Function(t) t.WorkflowTaskId))
        Assert.Equal({schema.Second}, _service.GetWorkflowTasks(New WorkflowTaskCriteria With {.UserId = 1}).Select(Function(t) t.WorkflowTaskId))
        Assert.True(_service.UserHasAccess(schema.Second, 1))
        Assert.False(_service.UserHasAccess(schema.First, 1))

        _Enqueue(schema.First, 101, 102, 103)
        _Enqueue(schema.Second, 104)
        Dim queue As New PendingWorkflowTasksCriteria With {.WorkflowTaskId = schema.First}
        Assert.Equal(3, _service.GetPendingTaskCount(queue))
        Assert.Equal(4, _service.GetPendingTaskCount(New PendingWorkflowTasksCriteria With {.WorkflowSchemaId = schema.SchemaId}))
        Assert.Equal(101, _service.GetFirstAvailableDocumentIdForQueue(queue, New DocumentCheckoutCriteria))
        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO checkouts (item_id, item_type) VALUES (101, {CInt(EventItemTypes.Document)}), (102, {CInt(EventItemTypes.Receipt)})")
        End Using
        ' Document 101 is checked out; the receipt checkout with the id 102 is another item.
        Assert.Equal(102, _service.GetFirstAvailableDocumentIdForQueue(queue, New DocumentCheckoutCriteria))
        Assert.Equal(0, _service.GetFirstAvailableDocumentIdForQueue(New PendingWorkflowTasksCriteria With {.WorkflowTaskId = -1}, New DocumentCheckoutCriteria))
    End Sub

    <Fact>
    Public Sub DocumentInWorkflow_StateRemovalChecksAndRemoval()
        Dim schema = _AddSchema("Liens", WorkflowTaskTypes.DocumentRecording)
        _Enqueue(schema.Second, 201)
        Dim state = _service.GetDocumentCurrentState(201)
        Assert.Equal((schema.Second, "Liens Verify"), (state.WorkflowTaskId, state.TaskName))
        Assert.Empty(_service.GetWorkFlowRemovalValidationItems(Tuple.Create(201, "2026-000201")))

        _service.RemoveFromWorkFlow(201)
        Assert.Null(_service.GetDocumentCurrentState(201))
        Assert.Contains("2026-000201 is not in the workflow", _service.GetWorkFlowRemovalValidationItems(Tuple.Create(201, "2026-000201")).Single().Message)
        Assert.Throws(Of ArgumentException)(Function() _service.GetDocumentCurrentState(0))
    End Sub

    <Fact>
    Public Sub Schemas_ByTaskType_WithBlankItem_AndByInstrument()
        Dim recording = _AddSchema("Recording Flow", WorkflowTaskTypes.DocumentRecording)
        Dim vendor = _AddSchema("Vendor Flow", WorkflowTaskTypes.eRecording)
        Dim eRecordingItems = _service.GetSchemasForDropDown(New WorkflowSchemaCriteria With {.WorkflowTaskTypeFilter = WorkflowTaskTypes.eRecording})
        Assert.Contains(eRecordingItems, Function(i) i.Value = vendor.SchemaId)
        Assert.DoesNotContain(eRecordingItems, Function(i) i.Value = recording.SchemaId)
        Dim withBlank = _service.GetSchemasForDropDown(New WorkflowSchemaCriteria With {.WorkflowTaskTypeFilter = WorkflowTaskTypes.DocumentRecording, .AddBlankItem = True})
        Assert.Equal((0, ""), (withBlank(0).Value, withBlank(0).Display))
        Assert.Contains(withBlank, Function(i) i.Value = recording.SchemaId)

        Dim instrument As New InstrumentEntity With {.Code = "EDEED", .Name = "eDeed", .WorkflowSchemaId = recording.SchemaId, .ERecordingWorkflowSchemaId = vendor.SchemaId}
        Assert.Empty(New InstrumentService(_db.ConnectionString).SaveInstrument(New SaveInstrumentArgs With {.Instrument = instrument}, True))
        Assert.Equal("Vendor Flow", _service.GetERecordingWorkflowSchemaEntityByInstrument(instrument.InstrumentId).Name)
        Assert.Null(_service.GetERecordingWorkflowSchemaEntityByInstrument(-1))
    End Sub

    <Fact>
    Public Sub TaskOptions_SaveReplaceRead_AndConfidences()
        Dim schema = _AddSchema("Options", WorkflowTaskTypes.DocumentRecording)
        Assert.Equal(String.Empty, _service.GetTaskOptionValue("auto_advance", schema.First))
        _service.SaveTaskOption(schema.First, "auto_advance", "1")
        _service.SaveTaskOption(schema.First, "auto_advance", "0")
        _service.SaveTaskOption(schema.Second, "auto_advance", "1")
        Assert.Equal("0", _service.GetTaskOptionValue("auto_advance", schema.First))
        Assert.Equal("1", _service.GetTaskOptionValue("auto_advance", schema.Second))

        Dim confidences = _service.GetAutoIndexConfidences()
        Assert.Equal(90, confidences.Single(Function(c) c.FieldName = "Grantor").Confidence)
        Assert.Equal(5, confidences.Count)
    End Sub
End Class
