Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports Processors
Imports DocuProCommon.POCO
Imports DocuProCommon.Criteria
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
''' <summary>
''' Facade over PrintQueueProcessor for print queues, their items and public printing fees.
''' </summary>
Public Class PrintQueueService


#Region " Variables and Constructors "
    ''' <summary>
    ''' Created once on first use. Later calls on this service reuse the same processor.
    ''' </summary>
    Private _printQueueProcessor As Lazy(Of PrintQueueProcessor)
    ''' <summary>
    ''' Stays String.Empty when the parameterless constructor runs, so the loader below falls back
    ''' to the parameterless processor.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Sub New()
        _InitializeProcessors()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Public Sub New(connectionString As String)
        ' The lambda reads this field only when Value is first accessed, not while the Lazy is
        ' being set up. Being ReadOnly, the field cannot change after construction, so the
        ' processor always sees the constructor's value.
        Me._connectionString = connectionString
        _InitializeProcessors()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Private Sub _InitializeProcessors()
        ' A Lazy built from just a factory uses ExecutionAndPublication mode, so concurrent first
        ' calls still build one processor. If the factory throws, that exception is cached and
        ' rethrown on every later Value access for the life of this service.
        _printQueueProcessor = _
            New Lazy(Of PrintQueueProcessor)(Function() _LoadPrintQueueProcessor)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NonSecurityRelated)>
    Private Function _LoadPrintQueueProcessor() As PrintQueueProcessor
        ' Nothing, empty or whitespace selects the parameterless processor and its default
        ' database.
        If String.IsNullOrWhiteSpace(_connectionString) = True Then
            ' A service built with Nothing or a blank string ends up here, the same as one built
            ' with the parameterless constructor.
            Return New PrintQueueProcessor
        Else
            Return New PrintQueueProcessor(_connectionString)
        End If
    End Function
#End Region
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function CalculatePublicPrintingFeesForPrintJob(args As CalculatePublicPrintingFeeArgs) As Decimal
        ' Every public member forwards straight to the shared processor through Value. Whichever
        ' member is called first pays the cost of building it, and return values and exceptions
        ' pass through without change.
        Return _printQueueProcessor.Value.CalculatePublicPrintingFeesForPrintJob(args)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetPrintQueueTotal(printQueueId As Int64) As Decimal
        ' The Int64 queue id is handed on as is; the total is whatever the processor computes.
        Return _printQueueProcessor.Value.GetPrintQueueTotal(printQueueId)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetOpenPrintQueueEntity(userId As Integer, workstation As String) As PrintQueueEntity
        ' Lookup by user and workstation together; this service does no checking of either
        ' argument.
        Return _printQueueProcessor.Value.GetOpenPrintQueueEntity(userId, workstation)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetPrintQueues(criteria As PrintQueueCriteria) As List(Of PrintQueue)
        ' Returns PrintQueue objects, while GetPrintQueue below returns a PrintQueueEntity.
        ' UpdatePrintQueue and UpdatePrintQueueEntity mirror that split, so callers must use the
        ' update that matches the shape they hold.
        Return _printQueueProcessor.Value.GetPrintQueues(criteria)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetPrintQueueItemsRelatedToDocument(documentId As Integer) As List(Of PrintQueueItemEntity)
        ' Queried by an Integer document id, unlike the queue methods, which take an Int64 queue
        ' id.
        Return _printQueueProcessor.Value.GetPrintQueueItemsRelatedToDocument(documentId)

    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub SavePrintQueueEntity(printQueueEntity As PrintQueueEntity)
        _printQueueProcessor.Value.SavePrintQueueEntity(printQueueEntity)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetPrintQueueItems(printQueueId As Int64) As List(Of PrintQueueItemEntity)
        Return _printQueueProcessor.Value.GetPrintQueueItems(printQueueId)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub DeletePrintQueueItem(printQueueItem As PrintQueueItemEntity)
        ' Takes the whole item entity, whereas DeletePrintQueue below takes only the queue's id.
        _printQueueProcessor.Value.DeletePrintQueueItem(printQueueItem)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub DeletePrintQueue(printQueueId As Int64)
        _printQueueProcessor.Value.DeletePrintQueue(printQueueId)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub UpdatePrintQueue(printItem As PrintQueue)
        _printQueueProcessor.Value.UpdatePrintQueue(printItem)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub UpdatePrintQueueEntity(printItem As PrintQueueEntity)
        _printQueueProcessor.Value.UpdatePrintQueueEntity(printItem)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Sub UpdatePrintQueueItem(printQueueItemEntity As PrintQueueItemEntity)
        _printQueueProcessor.Value.UpdatePrintQueueItem(printQueueItemEntity)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DoesNotGetLogic)>
    Public Function GetPrintQueue(printQueueId As Int64) As PrintQueueEntity
        ' Single-queue lookup by id, returning the entity shape rather than the PrintQueue shape
        ' from GetPrintQueues.
        Return _printQueueProcessor.Value.GetPrintQueue(printQueueId)
    End Function
End Class
