' Exposes the record sync queue by forwarding each call to one RecordSyncQueueProcessor held in a
' Lazy, so the processor is built only on the first call that reads Value. A non-blank connection
' string given to the constructor is passed to that processor; otherwise its parameterless
' constructor is used. Queue entries are added, removed or marked from arguments.
' PopulateRecordSyncQueue and GetRecordSyncQueueProcessArgs both return lists of
' RecordSyncQueueProcessArgs, the first from export criteria and the second from a county key.
Imports Processors
Imports DocuProCommon.Criteria
Imports System.Collections.Generic
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.iDocCounty
Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports System.ServiceModel

Public Class RecordSyncQueueService

    Private _recordSyncQueueProcessor As Lazy(Of RecordSyncQueueProcessor)
    ''' <summary>
    ''' Stays empty with the parameterless constructor; the factory treats whitespace-only values as
    ''' empty too.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Public Sub New()

        _InitializeProcessors()

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Public Sub New(ByVal connectionString As String)

        _connectionString = connectionString
        _InitializeProcessors()

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Sub _InitializeProcessors()

        ' Only the factory is stored; the processor is created lazily and then reused for the life
        ' of this service instance.
        _recordSyncQueueProcessor = New Lazy(Of RecordSyncQueueProcessor)(Function() _LoadRecordSyncQueueProcessor())

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Function _LoadRecordSyncQueueProcessor() As RecordSyncQueueProcessor

        ' A Nothing, empty or whitespace-only string falls back to New RecordSyncQueueProcessor().
        If String.IsNullOrWhiteSpace(_connectionString) = True Then

            Return New RecordSyncQueueProcessor()

        End If

        Return New RecordSyncQueueProcessor(_connectionString)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub AddQueueRecord(addSyncQueueRecordArgs As AddSyncQueueRecordArgs)

        _recordSyncQueueProcessor.Value.AddQueueRecord(addSyncQueueRecordArgs)

    End Sub

    Public Sub DeleteQueueRecord(queueRecord As RecordSyncQueueEntity)

        _recordSyncQueueProcessor.Value.DeleteQueueRecord(queueRecord)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub RemoveRecords(queueRecordIds As List(Of Integer))

        ' Takes a list of ids rather than an entity, unlike DeleteQueueRecord; the list is
        ' forwarded as is, so an empty or Nothing list is left to the processor.
        _recordSyncQueueProcessor.Value.RemoveRecords(queueRecordIds)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub MarkItemAsChecked(recordSyncQueueEntity As RecordSyncQueueEntity, queueRecordIds As List(Of Integer), message As String)

        ' The entity, the id list and the message all go to the processor in one call; this layer
        ' does not relate them to each other.
        _recordSyncQueueProcessor.Value.MarkItemAsChecked(recordSyncQueueEntity, queueRecordIds, message)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub WriteEventLog(message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)

        _recordSyncQueueProcessor.Value.WriteEventLog(message, entryType, isLoggingEnabled)

    End Sub

    Public Function PopulateRecordSyncQueue(iDocExportCriteria As iDocExportCriteria) As List(Of RecordSyncQueueProcessArgs)

        Return _recordSyncQueueProcessor.Value.PopulateRecordSyncQueue(iDocExportCriteria)

    End Function

    Public Function GetRecordSyncQueueProcessArgs(countyKey As String, enableLogging As Boolean) As List(Of RecordSyncQueueProcessArgs)

        ' The county key and the enableLogging flag are forwarded as given, with no checks here.
        Return _recordSyncQueueProcessor.Value.GetRecordSyncQueueProcessArgs(countyKey, enableLogging)

    End Function

End Class
