Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports Microsoft.EntityFrameworkCore
Imports Xunit

Public Class PartyServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As PartyService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New PartyService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub Parties_FilterTransposeNamesAndSorts()
        Using context = _db.CreateContext()
            ' Document 501 has two grantor-type rows, one with no first or middle name; document
            ' 502 has one of the other type.
            context.Database.ExecuteSql($"INSERT INTO parties (document_id, party_type, first_name, middle_name, last_name, is_primary, sort_order) VALUES
                (501, 1, 'John', 'A', 'Smith', true, 1), (501, 1, NULL, NULL, 'Acme LLC', false, 7), (502, 2, 'Mary', NULL, 'Jones', true, 0)")
        End Using
        Dim ids = {501, 502}.ToList()
        ' Filtering on grantor keeps only 501's rows in sort order 1 then 7; Deliminate gives
        ' "Last, First Middle", while a name with no first name stays as its last name alone.
        Assert.Equal({"Smith, John A", "Acme LLC"}, _service.GetPartiesByDocumentId(New PartyCriteria With {.DocumentIds = ids, .PartyType = PartyTypes.Grantor, .Deliminate = True}).Select(Function(p) p.Name))
        ' ExcludePrimary drops the Smith and Jones rows, leaving the one non-primary party.
        Assert.Equal("Acme LLC", _service.GetPartiesByDocumentId(New PartyCriteria With {.DocumentIds = ids, .ExcludePrimary = True}).Single().Name)
        ' All names use "First Middle Last" order and come back sorted alphabetically.
        Assert.Equal({"Acme LLC", "John A Smith", "Mary Jones"}, _service.GetAllNames())
        Assert.Equal(2, _service.CorrectPartySorts(501, 502))
    End Sub

    <Fact>
    Public Sub Races_SaveReplacesAndReads()
        _service.SaveRaces(77, {2, 5}.Select(Function(r) New MarriagePartyRacesEntity With {.RaceId = r}).ToList())
        ' The second save replaces the first set rather than adding to it, so race 2 is gone
        ' afterwards.
        _service.SaveRaces(77, {3, 5}.Select(Function(r) New MarriagePartyRacesEntity With {.RaceId = r}).ToList())
        Assert.Equal({3, 5}, _service.GetRacesForParty(77))
        ' Race entities carry the party id they were saved under.
        Assert.Equal(77, _service.GetRaceEntitiesForParty(77)(0).PartyId)
    End Sub
End Class
