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

    ''' <summary>A schema with the tasks 2 and 1, in that order; returns the schema and its first and second tasks.</summary>
    Private Function _Schema(name As String, taskType As WorkflowTaskTypes) As (Id As Integer, First As Integer, Second As Integer)
        Using context = _db.CreateContext()
            Dim schema As New WorkflowSchemaEntity With {.Name = name, .WorkflowTaskType = taskType}
            context.WorkflowSchemas.Add(schema)
            context.SaveChanges()
            Dim tasks = {2, 1}.Select(Function(n) New WorkflowTask With {.WorkflowSchemaId = schema.WorkflowSchemaId, .Name = $"{name} {n}", .Sequence = n}).ToList()
            context.WorkflowTasks.AddRange(tasks)
            context.SaveChanges()
            Return (schema.WorkflowSchemaId, tasks(1).WorkflowTaskId, tasks(0).WorkflowTaskId)
        End Using
    End Function

    ''' <summary>Puts the documents in the task's queue, the first having waited longest, and gives user 1 the task.</summary>
    Private Sub _Enqueue(taskId As Integer, ParamArray documentIds As Integer())
        Using context = _db.CreateContext()
            For index As Integer = 0 To documentIds.Length - 1
                context.DocumentWorkflowStates.Add(New DocumentWorkflowState With {.DocumentId = documentIds(index), .WorkflowTaskId = taskId, .EnteredOn = Now.AddMinutes(index - 60)})
            Next
            context.WorkflowTaskUsers.Add(New WorkflowTaskUser With {.WorkflowTaskId = taskId, .UserId = 1})
            context.SaveChanges()
        End Using
    End Sub

    <Fact>
    Public Sub TasksAndQueues()
        Dim schema = _Schema("Deeds", WorkflowTaskTypes.DocumentRecording)
        Assert.Equal({schema.First, schema.Second}, _service.GetWorkflowTasks(New WorkflowTaskCriteria With {.WorkflowSchemaId = schema.Id}).Select(Function(t) t.WorkflowTaskId))
        _Enqueue(schema.First, 101, 102, 103)
        Assert.True(_service.UserHasAccess(schema.First, 1))
        Assert.False(_service.UserHasAccess(schema.Second, 1))
        Dim queue As New PendingWorkflowTasksCriteria With {.WorkflowTaskId = schema.First}
        Assert.Equal(3, _service.GetPendingTaskCount(queue))
        Assert.Equal(101, _service.GetFirstAvailableDocumentIdForQueue(queue, New DocumentCheckoutCriteria))
        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO checkouts (item_id, item_type, user_id, check_out_date) VALUES (101, {CInt(EventItemTypes.Document)}, 1, localtimestamp), (102, {CInt(EventItemTypes.Receipt)}, 1, localtimestamp)")
        End Using
        ' Document 101 is checked out; 102 is only the id of a checked-out receipt.
        Assert.Equal(102, _service.GetFirstAvailableDocumentIdForQueue(queue, New DocumentCheckoutCriteria))
        Assert.Equal(0, _service.GetFirstAvailableDocumentIdForQueue(New PendingWorkflowTasksCriteria With {.WorkflowTaskId = schema.Second}, New DocumentCheckoutCriteria))
    End Sub

    <Fact>
    Public Sub DocumentInWorkflow()
        Dim schema = _Schema("Liens", WorkflowTaskTypes.DocumentRecording)
        _Enqueue(schema.Second, 201)
        Assert.Equal(schema.Second, _service.GetDocumentCurrentState(201).WorkflowTaskId)
        Assert.Empty(_service.GetWorkFlowRemovalValidationItems(Tuple.Create(201, "2026-201")))
        _service.RemoveFromWorkFlow(201)
        Assert.Null(_service.GetDocumentCurrentState(201))
        Assert.Contains("2026-201 is not in the workflow", _service.GetWorkFlowRemovalValidationItems(Tuple.Create(201, "2026-201")).Single().Message)
        Assert.Throws(Of ArgumentException)(Function() _service.GetDocumentCurrentState(0))
    End Sub

    <Fact>
    Public Sub Schemas()
        Dim recording = _Schema("Recording Flow", WorkflowTaskTypes.DocumentRecording)
        Dim vendor = _Schema("Vendor Flow", WorkflowTaskTypes.eRecording)
        Assert.Equal({vendor.Id}, _service.GetSchemasForDropDown(New WorkflowSchemaCriteria With {.WorkflowTaskTypeFilter = WorkflowTaskTypes.eRecording}).Select(Function(i) i.Value))
        Dim withBlank = _service.GetSchemasForDropDown(New WorkflowSchemaCriteria With {.WorkflowTaskTypeFilter = WorkflowTaskTypes.DocumentRecording, .AddBlankItem = True})
        Assert.Equal((0, ""), (withBlank(0).Value, withBlank(0).Display))
        Assert.Contains(withBlank, Function(i) i.Value = recording.Id)
        Dim instrument As New InstrumentEntity With {.Code = "EDEED", .Name = "eDeed", .WorkflowSchemaId = recording.Id, .ERecordingWorkflowSchemaId = vendor.Id}
        Call New InstrumentService(_db.ConnectionString).SaveInstrument(New SaveInstrumentArgs With {.Instrument = instrument}, True)
        Assert.Equal("Vendor Flow", _service.GetERecordingWorkflowSchemaEntityByInstrument(instrument.InstrumentId).Name)
        Assert.Null(_service.GetERecordingWorkflowSchemaEntityByInstrument(-1))
    End Sub

    <Fact>
    Public Sub TaskOptionsAndConfidences()
        Dim schema = _Schema("Options", WorkflowTaskTypes.DocumentRecording)
        Assert.Equal("", _service.GetTaskOptionValue("auto_advance", schema.First))
        _service.SaveTaskOption(schema.First, "auto_advance", "1")
        _service.SaveTaskOption(schema.First, "auto_advance", "0")
        Assert.Equal("0", _service.GetTaskOptionValue("auto_advance", schema.First))
        Assert.Equal(90, _service.GetAutoIndexConfidences().Single(Function(c) c.FieldName = "Grantor").Confidence)
    End Sub
End Class
