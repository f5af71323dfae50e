Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

''' <summary>A document's grantors and grantees, and a marriage party's races.</summary>
Partial Public Class PartyProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Parties "
    Public Function GetPartiesByDocumentId(criteria As PartyCriteria) As List(Of Party)
        ' A Nothing id list becomes empty, and the query then matches no party.
        Dim documentIds = If(criteria.DocumentIds, New List(Of Integer))
        Using context = CreateContext()
            Dim query = context.Parties.AsNoTracking().Where(Function(p) documentIds.Contains(p.DocumentId))
            Dim partyType = criteria.PartyType
            ' Each filter is added only when asked for. OnlyPrimary and ExcludePrimary set
            ' together leave no parties.
            If partyType.HasValue Then query = query.Where(Function(p) p.PartyType = partyType.Value)
            If criteria.OnlyPrimary Then query = query.Where(Function(p) p.IsPrimary)
            If criteria.ExcludePrimary Then query = query.Where(Function(p) Not p.IsPrimary)
            ' Parties are ordered by document, then type, then SortOrder, with PartyId breaking
            ' ties so equal sort numbers still come out in a fixed order.
            Dim parties = query.OrderBy(Function(p) p.DocumentId).ThenBy(Function(p) p.PartyType).ThenBy(Function(p) p.SortOrder).ThenBy(Function(p) p.PartyId).ToList()
            ' Name is rebuilt from the name parts after loading. The parties are not tracked, so
            ' this Name is never written back. For example, with Deliminate set and DeliminateChar
            ' "," the name becomes "SMITH, JOHN A".
            parties.ForEach(Sub(p) p.Name = _FormatName(p, criteria.Deliminate, criteria.DeliminateChar))
            Return parties
        End Using
    End Function

    Public Function GetAllNames() As List(Of String)
        Using context = CreateContext()
            ' AsEnumerable brings every party into memory, because _FormatName runs in .NET. Blank
            ' names are dropped. Distinct is case-sensitive while the sort ignores case, so
            ' "Smith" and "SMITH" both stay and sit next to each other.
            Return context.Parties.AsNoTracking().AsEnumerable().Select(Function(p) _FormatName(p, False, Nothing)).Where(Function(n) n.Length > 0).
                Distinct().OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
        End Using
    End Function

    ''' <summary>Numbers each document's parties of a type 1, 2, 3 ..., the primary first; returns how many changed.</summary>
    Public Function CorrectPartySorts(startingDocumentId As Long, endingDocumentId As Long) As Integer
        Using context = CreateContext()
            ' The parties are tracked, so setting SortOrder is recorded for SaveChanges. Within
            ' each (document, type) group the primary comes first, then the old SortOrder, then
            ' PartyId. For example, grantees with sort 3, 5 and a primary with 7 become 1 for the
            ' primary, then 2 and 3.
            context.Parties.Where(Function(p) p.DocumentId >= startingDocumentId AndAlso p.DocumentId <= endingDocumentId).AsEnumerable().GroupBy(Function(p) (p.DocumentId, p.PartyType)).
                SelectMany(Function(g) g.OrderByDescending(Function(p) p.IsPrimary).ThenBy(Function(p) p.SortOrder).ThenBy(Function(p) p.PartyId).Select(Function(p, i) (Party:=p, SortOrder:=i + 1))).
                ToList().ForEach(Sub(n) n.Party.SortOrder = n.SortOrder)
            ' Only the parties whose number changed are written.
            Return context.SaveChanges()
        End Using
    End Function
#End Region
#Region " Races "
    Public Sub SaveRaces(partyId As Integer, races As List(Of MarriagePartyRacesEntity))
        Using context = CreateContext()
            ' ExecuteDelete runs against the database at once, before and apart from the
            ' SaveChanges below.
            context.MarriagePartyRaces.Where(Function(r) r.PartyId = partyId).ExecuteDelete()
            ' Only RaceId is taken from the given entities, duplicates collapse to one row, and
            ' PartyId is forced to the argument. Passing Nothing or an empty list leaves the party
            ' with no races.
            context.MarriagePartyRaces.AddRange(If(races, New List(Of MarriagePartyRacesEntity)).Select(Function(r) r.RaceId).Distinct().Select(Function(r) New MarriagePartyRacesEntity With {.PartyId = partyId, .RaceId = r}))
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetRacesForParty(partyId As Integer) As List(Of Integer)
        ' The ids keep the order of GetRaceEntitiesForParty, which is row id order.
        Return GetRaceEntitiesForParty(partyId).Select(Function(r) r.RaceId).ToList()
    End Function

    Public Function GetRaceEntitiesForParty(partyId As Integer) As List(Of MarriagePartyRacesEntity)
        Using context = CreateContext()
            Return context.MarriagePartyRaces.AsNoTracking().Where(Function(r) r.PartyId = partyId).OrderBy(Function(r) r.MarriagePartyRaceId).ToList()
        End Using
    End Function
#End Region
#Region " Private Methods "
    ''' <summary>"JOHN A SMITH"; transposed, "SMITH, JOHN A" with the delimiter given.</summary>
    Private Shared Function _FormatName(party As Party, transpose As Boolean, delimiter As String) As String
        ' A blank first or middle name is left out, and the rest are trimmed and joined with one
        ' space.
        Dim given As String = String.Join(" ", {party.FirstName, party.MiddleName}.Where(Function(n) Not String.IsNullOrWhiteSpace(n)).Select(Function(n) n.Trim()))
        Dim last As String = If(party.LastName, String.Empty).Trim()
        If given.Length = 0 Then Return last
        If last.Length = 0 Then Return given
        ' For first "John", no middle name and last "Smith", the result is "John Smith".
        ' Transposed with delimiter "," it is "Smith, John", and with delimiter Nothing it is
        ' "Smith John".
        Return If(transpose, $"{last}{delimiter} {given}", $"{given} {last}")
    End Function
#End Region
End Class
