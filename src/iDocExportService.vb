' Exposes the iDoc export by forwarding calls to one iDocExportProcessor held in a Lazy and built
' on the first call that reads Value. The constructor's connection string is used when it is not
' blank; otherwise the processor's parameterless constructor is used. DoExport first writes an
' information entry through the processor's WriteEventLog, passing the criteria's EnableLogging
' flag, then runs the export on the same processor instance.
Imports DocuProCommon
Imports Processors
Imports DocuProCommon.Criteria
Imports DocuProCommon.iDocSync
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports System.ServiceModel

Public Class iDocExportService

    Private _iDocExportProcessor As Lazy(Of iDocExportProcessor)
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

        ' Both the log write and the export in DoExport read this same Value, so they share one
        ' processor instance.
        _iDocExportProcessor = New Lazy(Of iDocExportProcessor)(Function() _LoadiDocExportProcessor())

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoProperties)>
    Private Function _LoadiDocExportProcessor() As iDocExportProcessor

        ' A Nothing, empty or whitespace-only string falls back to New iDocExportProcessor().
        If String.IsNullOrWhiteSpace(_connectionString) = True Then

            Return New iDocExportProcessor()

        End If

        Return New iDocExportProcessor(_connectionString)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function DoesCustomerHaveiDocSyncHistory(customerId As Integer) As Boolean

        Return _iDocExportProcessor.Value.DoesCustomerHaveiDocSyncHistory(customerId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function DoExport(criteria As iDocExportCriteria) As iDocExportResults

        ' criteria is dereferenced here before DoExport runs, so a Nothing criteria raises
        ' NullReferenceException and no export starts; this log call is also what first builds the
        ' processor when nothing else has.
        _iDocExportProcessor.Value.WriteEventLog("Entering Service DoExport Function", EventLogEntryType.Information, criteria.EnableLogging)
        Return _iDocExportProcessor.Value.DoExport(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub PerformInitialExportLogging()

        _iDocExportProcessor.Value.PerformInitialExportLogging()

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Function PerformInitialExportValidation(filter As String, filePath As String) As iDocSync.iDocExportResults

        ' The filter and file path go to the processor unchanged, and the result has the same type
        ' that DoExport returns.
        Return _iDocExportProcessor.Value.PerformInitialExportValidation(filter, filePath)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Service)>
    Public Sub WriteEventLog(message As String, entryType As Diagnostics.EventLogEntryType, isLoggingEnabled As Boolean)

        _iDocExportProcessor.Value.WriteEventLog(message, entryType, isLoggingEnabled)

    End Sub


End Class
