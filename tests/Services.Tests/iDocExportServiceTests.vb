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
    Public Sub DoExport_ValidatesThenWritesFilesHistoryAndLog()
        ' Both arguments are invalid, and together they must produce exactly two messages.
        Assert.Equal(2, _service.PerformInitialExportValidation("x'; drop", "/no/such/folder").Messages.Count)
        Dim folder = Directory.CreateTempSubdirectory().FullName
        Using context = _db.CreateContext()
            ' Both documents share a record date, so only the "2024*" number filter separates
            ' them.
            context.Database.ExecuteSql($"INSERT INTO documents (document_id, document_number, record_date) VALUES (1, '2024-1', {#3/4/2024#}), (2, '2023-9', {#3/4/2024#})")
            context.Database.ExecuteSql($"INSERT INTO parties (document_id, party_type, last_name, first_name) VALUES (1, 1, 'Lee', 'Ann'), (2, 1, 'Roe', 'Jo')")
            context.Database.ExecuteSql($"INSERT INTO legals (document_id, lot) VALUES (1, '4')")
            context.Database.ExecuteSql($"INSERT INTO images (document_id, page_number) VALUES (1, 1), (1, 2)")
        End Using
        ' Logging is prepared before the export so the export can write to the event log.
        _service.PerformInitialExportLogging()
        Dim results = _service.DoExport(New iDocExportCriteria With {.CustomerId = 7, .DocumentNumberFilter = "2024*", .ExportPath = folder, .EnableLogging = True})
        ' Only document 1 matches, giving its one party, one legal and two images. Roe's party
        ' belongs to 2023-9 and is left out.
        Assert.Equal({1, 1, 1, 2}, {results.DocumentCount, results.PartyCount, results.LegalCount, results.ImageCount})
        ' The fields are document id, party type, last name and first name, each followed by a
        ' pipe.
        Assert.Equal("1|1|Lee|Ann|", File.ReadAllLines(Path.Combine(folder, "parties.txt")).Single())
        Assert.True(_service.DoesCustomerHaveiDocSyncHistory(7))
        ' The log entry names the destination folder.
        Assert.Contains(File.ReadAllLines(Processors.EventLogFile.FilePath), Function(l) l.Contains($"to {folder}"))
        Directory.Delete(folder, True)
    End Sub
End Class
