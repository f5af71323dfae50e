Imports DocuProCommon.Enums
Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class ExportServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture

    Public Sub New(db As DatabaseFixture)
        _db = db
    End Sub

    <Fact>
    Public Sub GrantorGranteeExport_OneRowPerPartyOfTheGivenDocuments()
        Using context = _db.CreateContext()
            context.Database.ExecuteSql($"INSERT INTO instruments (instrument_id, name) VALUES (1, 'Deed')")
            context.Database.ExecuteSql($"INSERT INTO documents (document_id, document_number, record_date, book, page) VALUES (1, 'D-1', '2024-05-01', '3', '44'), (2, 'D-2', '2024-05-02', '3', '45')")
            context.Database.ExecuteSql($"INSERT INTO document_instruments (document_id, instrument_id, is_primary) VALUES (1, 1, true)")
            context.Database.ExecuteSql($"INSERT INTO parties (document_id, party_type, last_name, first_name, middle_name) VALUES (1, {CInt(PartyTypes.Grantee)}, 'DOE', 'JANE', NULL), (1, {CInt(PartyTypes.Grantor)}, 'SMITH', 'JOHN', 'A'), (2, {CInt(PartyTypes.Grantor)}, 'OTHER', NULL, NULL)")
        End Using
        Dim rows = New ExportService(_db.ConnectionString).GetDataForGrantorGranteeCSVExport(New List(Of Integer) From {1})
        Assert.Equal({"Grantor SMITH, JOHN A", "Grantee DOE, JANE"}, rows.Select(Function(r) r.PartyType & " " & r.Name))
        Assert.All(rows, Sub(r) Assert.Equal({"D-1", "Deed", "3", "44"}, {r.DocumentNumber, r.Instrument, r.Book, r.Page}))
        Assert.Equal(#2024-5-1#, rows(0).RecordDate.Value)
        Assert.Empty(New ExportService(_db.ConnectionString).GetDataForGrantorGranteeCSVExport(New List(Of Integer)))
    End Sub
End Class
