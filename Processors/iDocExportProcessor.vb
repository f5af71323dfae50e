Imports System.IO
Imports System.Text.RegularExpressions
Imports DocuProCommon.Criteria
Imports DocuProCommon.iDocSync
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

Partial Public Class iDocExportProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Export "
    Public Function PerformInitialExportValidation(filter As String, filePath As String) As iDocExportResults
        Dim results As New iDocExportResults
        ' A null filter is tested as empty and passes. Because % and _ are refused, after
        ' LikePattern the only wildcards are the translated * and ?.
        If Not Regex.IsMatch(If(filter, String.Empty), "^[A-Za-z0-9*?-]*$") Then results.Messages.Add($"The filter ""{filter}"" may hold only letters, digits, dashes, * and ?.")
        ' Both checks always run, so a bad filter and a missing folder are reported together.
        If String.IsNullOrWhiteSpace(filePath) OrElse Not Directory.Exists(filePath) Then results.Messages.Add($"The folder ""{filePath}"" does not exist.")
        ' Success is true only when no message was added.
        results.Success = results.Messages.Count = 0
        Return results
    End Function

    Public Sub PerformInitialExportLogging()
        ' Whether to log comes from the idoc_enable_logging option, not from the caller.
        Dim enabled As Boolean = New UtilitiesProcessor(ConnectionString).GetBooleanOption(New OptionCriteria("idoc_enable_logging"))
        WriteEventLog($"iDoc export starting on {Environment.MachineName}.", EventLogEntryType.Information, enabled)
    End Sub

    ' Writes a pipe-delimited file for each table of the documents recorded in the range (each end optional) whose number fits the filter.
    Public Function DoExport(criteria As iDocExportCriteria) As iDocExportResults
        Dim results = PerformInitialExportValidation(criteria.DocumentNumberFilter, criteria.ExportPath)
        ' A failed validation returns its messages before any query runs or any file is written.
        If Not results.Success Then Return results
        ' A missing FromDate becomes Date.MinValue; .Date drops the time of day, so the whole
        ' first day is included.
        Dim fromDate As DateTime = If(criteria.FromDate, Date.MinValue).Date
        ' ToDate moves to midnight of the following day and is compared with <, which includes the
        ' whole last day. For example, 3/5 14:00 becomes 3/6 00:00. The default is MaxValue less
        ' one day, so AddDays(1) cannot overflow.
        Dim toDate As DateTime = If(criteria.ToDate, Date.MaxValue.AddDays(-1)).Date.AddDays(1)
        Dim pattern As String = LikePattern(criteria.DocumentNumberFilter)
        Dim folder As String = criteria.ExportPath
        Using context = CreateContext()
            ' The interpolated values go to the database as parameters. The column is aliased
            ' "Value" because EF Core's scalar SqlQuery reads that name. coalesce lets a null
            ' number match "%" as an empty string.
            Dim ids = context.Database.SqlQuery(Of Integer)($"SELECT document_id AS ""Value"" FROM documents
                WHERE record_date >= {fromDate} AND record_date < {toDate} AND coalesce(document_number, '') LIKE {pattern}").ToArray()
            ' Every file is filtered by the same id array, so the four files describe the same set
            ' of documents.
            results.DocumentCount = _WriteFile(context, folder, "documents", "document_id", ids, "document_number", "to_char(record_date, 'MM/DD/YYYY')")
            results.PartyCount = _WriteFile(context, folder, "parties", "party_id", ids, "party_type", "last_name", "first_name", "middle_name")
            results.LegalCount = _WriteFile(context, folder, "legals", "legal_id", ids, "lot", "block", "section", "township", "range")
            results.ImageCount = _WriteFile(context, folder, "images", "page_number", ids, "page_number", "relative_path", "file_name")
            ' The history row is saved only after all four files are written, so an exception
            ' during export leaves no sync record.
            context.IDocSyncHistories.Add(New IDocSyncHistory With {.CountyKey = criteria.CountyKey, .CustomerId = criteria.CustomerId, .SyncDate = Now})
            context.SaveChanges()
        End Using
        ' This message uses criteria.EnableLogging, not the idoc_enable_logging option.
        WriteEventLog($"iDoc export wrote {results.DocumentCount} documents to {folder}.", EventLogEntryType.Information, criteria.EnableLogging)
        Return results
    End Function

    Public Function DoesCustomerHaveiDocSyncHistory(customerId As Integer) As Boolean
        Using context = CreateContext()
            Return context.IDocSyncHistories.Any(Function(h) h.CustomerId = customerId)
        End Using
    End Function

    Public Sub WriteEventLog(message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)
        EventLogFile.Write("DocuPro iDoc Export", message, entryType, isLoggingEnabled)
    End Sub

    ' The LIKE pattern of a document number filter: * is any run, ? one character, blank is all.
    Friend Shared Function LikePattern(filter As String) As String
        ' For example, " AB-1*? " becomes "AB-1%_", and a blank or null filter becomes "%", which
        ' matches everything.
        Return If(String.IsNullOrWhiteSpace(filter), "%", filter.Trim().Replace("*", "%").Replace("?", "_"))
    End Function
#End Region
#Region " Private Methods "
    ' The document id, then the columns; only the ids are a parameter, the names are fixed.
    Private Shared Function _WriteFile(context As DocuProContext, folder As String, table As String, orderBy As String, ids As Integer(), ParamArray columns As String()) As Integer
        ' The format string has one %s for document_id and one "|%s" per column. For the documents
        ' table that is format('%s|%s|%s', document_id, document_number, to_char(...)).
        ' PostgreSQL's %s writes NULL as an empty field. The table and column names are pasted
        ' into the SQL text. {{0}} leaves a literal {0}, which SqlQueryRaw binds to the ids array
        ' for ANY.
        Dim lines = context.Database.SqlQueryRaw(Of String)($"SELECT format('%s{String.Concat(columns.Select(Function(c) "|%s"))}', document_id, {String.Join(", ", columns)}) AS ""Value""
            FROM {table} WHERE document_id = ANY({{0}}) ORDER BY document_id, {orderBy}", ids).ToList()
        ' Overwrites any existing table.txt in the folder; no rows gives an empty file.
        File.WriteAllLines(Path.Combine(folder, table & ".txt"), lines)
        ' The count returned is the number of lines written, one per row.
        Return lines.Count
    End Function
#End Region
End Class
