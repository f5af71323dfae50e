Imports System.IO
Imports DocuProCommon.Criteria
Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class iDocExportServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As iDocExportService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New iDocExportService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub Validation_ReportsBadFilterAndFolder()
        Assert.True(_service.PerformInitialExportValidation("2024-*", Path.GetTempPath()).Success)
        Dim bad = _service.PerformInitialExportValidation("x'; drop", "/no/such/folder")
        Assert.False(bad.Success)
        Assert.Equal(2, bad.Messages.Count)
    End Sub

    <Fact>
    Public Sub DoExport_WritesFilesAndHistory_AndLogs()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO documents (document_id, document_number, record_date) VALUES (1, '2024-1', {#3/4/2024#}), (2, '2023-9', {#3/4/2024#})")
            context.Database.ExecuteSql($"INSERT INTO parties (document_id, party_type, last_name, first_name) VALUES (1, 1, 'Lee', 'Ann'), (2, 1, 'Roe', 'Jo')")
            context.Database.ExecuteSql($"INSERT INTO legals (document_id, lot, block) VALUES (1, '4', '2')")
            context.Database.ExecuteSql($"INSERT INTO images (document_id, page_number, file_name) VALUES (1, 1, 'a.tif'), (1, 2, 'b.tif')")
        End Using
        Assert.False(_service.DoesCustomerHaveiDocSyncHistory(7))
        _service.PerformInitialExportLogging()
        Dim results = _service.DoExport(New iDocExportCriteria With {.CountyKey = "kent", .CustomerId = 7, .DocumentNumberFilter = "2024*", .ExportPath = folder, .EnableLogging = True})
        Assert.Equal({1, 1, 1, 2}, {results.DocumentCount, results.PartyCount, results.LegalCount, results.ImageCount})
        Assert.Equal("1|2024-1|03/04/2024", File.ReadAllText(Path.Combine(folder, "documents.txt")).Trim())
        Assert.Equal("1|1|Lee|Ann|", File.ReadAllLines(Path.Combine(folder, "parties.txt")).Single())
        Assert.True(_service.DoesCustomerHaveiDocSyncHistory(7))
        Assert.Contains(File.ReadAllLines(Processors.EventLogFile.FilePath), Function(l) l.Contains($"to {folder}"))
        _service.WriteEventLog("off", EventLogEntryType.Error, False)
        Assert.DoesNotContain(File.ReadAllLines(Processors.EventLogFile.FilePath), Function(l) l.EndsWith("Error DocuPro iDoc Export: off"))
        Directory.Delete(folder, True)
    End Sub
End Class
