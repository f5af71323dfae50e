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
            ' Document 2 has a grantor too, but it is not asked for below.
            context.Database.ExecuteSql($"INSERT INTO documents (document_id, document_number, book, page) VALUES (1, 'D-1', '3', '44'), (2, 'D-2', '3', '45')")
            context.Database.ExecuteSql($"INSERT INTO document_instruments (document_id, instrument_id, is_primary) VALUES (1, 1, true)")
            context.Database.ExecuteSql($"INSERT INTO parties (document_id, party_type, last_name, first_name, middle_name) VALUES (1, {CInt(PartyTypes.Grantee)}, 'DOE', 'JANE', NULL), (1, {CInt(PartyTypes.Grantor)}, 'SMITH', 'JOHN', 'A'), (2, {CInt(PartyTypes.Grantor)}, 'OTHER', NULL, NULL)")
        End Using
        ' Only document 1 is requested, so the "OTHER" grantor of document 2 is left out.
        Dim rows = New ExportService(_db.ConnectionString).GetDataForGrantorGranteeCSVExport(New List(Of Integer) From {1})
        ' The grantor comes before the grantee even though it was inserted after; the page column
        ' holds page, and a null middle name adds nothing after "JANE".
        Assert.Equal({"D-1 Deed 44 Grantor SMITH, JOHN A", "D-1 Deed 44 Grantee DOE, JANE"}, rows.Select(Function(r) $"{r.DocumentNumber} {r.Instrument} {r.Page} {r.PartyType} {r.Name}"))
    End Sub
End Class
