' Gives callers workflow operations: removing a document from workflow, reading a document's
' current state, listing schemas and tasks, counting pending tasks, reading and saving per-task
' options, checking user access and reading auto-index confidences. One Lazy WorkflowProcessor,
' set up by either constructor, serves every call. The connection string is fixed at construction
' and decides which processor constructor runs. Only GetDocumentCurrentState checks its argument
' before forwarding.
#Region " Imports(s) "

Imports DocuProCommon
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.Criteria
Imports DocuProCommon.Reports.Criteria
Imports DocuProCommon.Reports.POCO
Imports DocuProCommon.Reports.Results
Imports DocuProCommon.POCO
Imports DocuProCommon.Entities
Imports DocuProCommon.Arguments
Imports DocuProCommon.POCO.Lookups
Imports Processors

#End Region

''' <summary>
''' Facade over WorkflowProcessor. Every public method forwards one call to a processor
''' that is built on first use.
''' </summary>
Public Class WorkflowService
#Region " Constructor(s) "
    ''' <summary>
    ''' Leaves _connectionString at String.Empty, so the processor is later created with its
    ''' parameterless constructor.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Sub New()
        Call _InitializeProcessors()
    End Sub
    ''' <summary>
    ''' A null or whitespace connectionString ends up using WorkflowProcessor's parameterless constructor.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        Call _InitializeProcessors()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Sub _InitializeProcessors()
        ' The factory lambda runs on the first .Value read, not here, so constructing the service
        ' builds no processor. The default Lazy mode builds it once, even if several threads make
        ' their first call at the same time.
        _workflowProcessor = New Lazy(Of WorkflowProcessor)(Function() _LoadWorkflowProcessor())
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Function _LoadWorkflowProcessor() As WorkflowProcessor
        Return If(String.IsNullOrWhiteSpace(_connectionString), New WorkflowProcessor, New WorkflowProcessor(_connectionString))
    End Function

#End Region
#Region " Private Class Members "
    ''' <summary>
    ''' Assigned in _InitializeProcessors rather than in a constructor, so it cannot be ReadOnly. A
    ''' constructor that skips that call leaves it Nothing, and every public method then fails.
    ''' </summary>
    Private _workflowProcessor As Lazy(Of WorkflowProcessor)
    ''' <summary>
    ''' ReadOnly with an empty default; only the connection-string constructor changes it.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty
#End Region
#Region " Public Methods "

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub RemoveFromWorkFlow(documentId As Integer)
        _workflowProcessor.Value.RemoveFromWorkFlow(documentId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetAutoIndexConfidences() As List(Of AutoIndexConfidence)
        Return _workflowProcessor.Value.GetAutoIndexConfidences
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetDocumentCurrentState(documentId As Integer) As DocumentWorkflowState
        ' Validation runs before .Value, so rejected input does not cause the processor to be
        ' created.
        Core.Argument.IsNumericStringNotNullAndGreaterThanZero(documentId, "documentId")
        Return _workflowProcessor.Value.GetDocumentCurrentState(documentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetERecordingWorkflowSchemaEntityByInstrument(instrumentID As Integer) As WorkflowSchemaEntity
        ' The public name carries an ERecording prefix, but it forwards to the processor's
        ' GetWorkflowSchemaEntityByInstrument.
        Return _workflowProcessor.Value.GetWorkflowSchemaEntityByInstrument(instrumentID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetFirstAvailableDocumentIdForQueue(taskCriteria As PendingWorkflowTasksCriteria, checkoutCriteria As DocumentCheckoutCriteria) As Integer
        ' Both criteria objects are passed to the processor together; this layer does not combine
        ' or inspect them.
        Return _workflowProcessor.Value.GetFirstAvailableDocumentIdForQueue(taskCriteria, checkoutCriteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetPendingTaskCount(criteria As PendingWorkflowTasksCriteria) As Integer
        Return _workflowProcessor.Value.GetPendingTaskCount(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetSchemasForDropDown(criteria As WorkflowSchemaCriteria) As List(Of StandardComboBoxItem)
        Return _workflowProcessor.Value.GetSchemasForDropDown(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetTaskOptionValue(optionKey As String, taskId As Integer) As String
        Return _workflowProcessor.Value.GetTaskOptionValue(optionKey, taskId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetWorkFlowRemovalValidationItems(documentIds As Tuple(Of Integer, String)) As List(Of ValidationItem)
        Return _workflowProcessor.Value.GetWorkFlowRemovalValidationItems(documentIds)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function GetWorkflowTasks(criteria As WorkflowTaskCriteria) As List(Of WorkflowTask)
        Return _workflowProcessor.Value.GetWorkflowTasks(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub SaveTaskOption(taskID As Integer, optionKey As String, optionValue As String)
        _workflowProcessor.Value.SaveTaskOption(taskID, optionKey, optionValue)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function UserHasAccess(taskId As Integer, userId As Integer) As Boolean
        Return _workflowProcessor.Value.UserHasAccess(taskId, userId)
    End Function

#End Region
End Class
