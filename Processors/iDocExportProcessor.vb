Imports System.IO
Imports System.Text.RegularExpressions
Imports DocuProCommon.Criteria
Imports DocuProCommon.iDocSync
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' The iDoc export: the documents that the criteria select, with their parties, legals and images,
''' written as pipe-delimited files (documents.txt, parties.txt, legals.txt, images.txt) into a folder.
''' </summary>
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
    ''' <summary>The filter may hold letters, digits, dashes and the wildcards * and ?; the folder must exist.</summary>
    Public Function PerformInitialExportValidation(filter As String, filePath As String) As iDocExportResults
        Dim results As New iDocExportResults
        If Not Regex.IsMatch(If(filter, String.Empty), "^[A-Za-z0-9*?-]*$") Then results.Messages.Add($"The filter ""{filter}"" may hold only letters, digits, dashes, * and ?.")
        If String.IsNullOrWhiteSpace(filePath) OrElse Not Directory.Exists(filePath) Then results.Messages.Add($"The folder ""{filePath}"" does not exist.")
        results.Success = results.Messages.Count = 0
        Return results
    End Function

    ''' <summary>Logs the start of an export run, when the idoc_enable_logging option is on.</summary>
    Public Sub PerformInitialExportLogging()
        Dim enabled As Boolean = New UtilitiesProcessor(ConnectionString).GetBooleanOption(New OptionCriteria("idoc_enable_logging"))
        WriteEventLog($"iDoc export starting on {Environment.MachineName}.", EventLogEntryType.Information, enabled)
    End Sub

    ''' <summary>Writes the files when the filter and folder pass, and records the run.</summary>
    Public Function DoExport(criteria As iDocExportCriteria) As iDocExportResults
        Dim results = PerformInitialExportValidation(criteria.DocumentNumberFilter, criteria.ExportPath)
        If Not results.Success Then Return results
        Dim fromDate As DateTime = If(criteria.FromDate, Date.MinValue).Date
        Dim toDate As DateTime = If(criteria.ToDate, Date.MaxValue.AddDays(-1)).Date.AddDays(1)
        Dim pattern As String = LikePattern(criteria.DocumentNumberFilter)
        Using context = CreateContext()
            Dim ids = context.Database.SqlQuery(Of Integer)($"SELECT document_id AS ""Value"" FROM documents
                WHERE record_date >= {fromDate} AND record_date < {toDate} AND coalesce(document_number, '') LIKE {pattern}").ToArray()
            results.DocumentCount = _WriteFile(context, criteria.ExportPath, "documents.txt", $"SELECT format('%s|%s|%s', document_id, document_number, to_char(record_date, 'MM/DD/YYYY')) AS ""Value""
                FROM documents WHERE document_id = ANY({ids}) ORDER BY document_id")
            results.PartyCount = _WriteFile(context, criteria.ExportPath, "parties.txt", $"SELECT format('%s|%s|%s|%s|%s', document_id, party_type, last_name, first_name, middle_name) AS ""Value""
                FROM parties WHERE document_id = ANY({ids}) ORDER BY document_id, party_id")
            results.LegalCount = _WriteFile(context, criteria.ExportPath, "legals.txt", $"SELECT format('%s|%s|%s|%s|%s|%s', document_id, lot, block, section, township, range) AS ""Value""
                FROM legals WHERE document_id = ANY({ids}) ORDER BY document_id, legal_id")
            results.ImageCount = _WriteFile(context, criteria.ExportPath, "images.txt", $"SELECT format('%s|%s|%s|%s', document_id, page_number, relative_path, file_name) AS ""Value""
                FROM images WHERE document_id = ANY({ids}) ORDER BY document_id, page_number")
            context.IDocSyncHistories.Add(New IDocSyncHistory With {.CountyKey = criteria.CountyKey, .CustomerId = criteria.CustomerId, .SyncDate = Now, .DocumentCount = ids.Length})
            context.SaveChanges()
        End Using
        WriteEventLog($"iDoc export wrote {results.DocumentCount} documents to {criteria.ExportPath}.", EventLogEntryType.Information, criteria.EnableLogging)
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

    ''' <summary>The LIKE pattern of a document number filter: * is any run, ? one character, blank is all.</summary>
    Friend Shared Function LikePattern(filter As String) As String
        Return If(String.IsNullOrWhiteSpace(filter), "%", filter.Trim().Replace("*", "%").Replace("?", "_"))
    End Function
#End Region
#Region " Private Methods "
    Private Shared Function _WriteFile(context As DocuProContext, folder As String, fileName As String, sql As FormattableString) As Integer
        Dim lines = context.Database.SqlQuery(Of String)(sql).ToList()
        File.WriteAllLines(Path.Combine(folder, fileName), lines)
        Return lines.Count
    End Function
#End Region
End Class
