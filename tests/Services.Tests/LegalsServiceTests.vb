Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Xunit

Public Class LegalsServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As LegalsService

    Public Sub New(db As DatabaseFixture)
        _db = db
        ' The service opens its own connections from the connection string, so rows added through
        ' a fixture context are saved and visible to it before it is called.
        _service = New LegalsService(db.ConnectionString)
    End Sub

    ''' <summary>
    ''' Inserts legals straight through a context, bypassing the service, so the delete and lookup
    ''' calls below meet rows that reference their subdivisions or township, range and section
    ''' values.
    ''' </summary>
    Private Sub _AddLegals(ParamArray legals As Legal())
        Using context = _db.CreateContext()
            context.Legals.AddRange(legals)
            context.SaveChanges()
        End Using
    End Sub

    <Fact>
    Public Sub CitiesAndSubdivisions_SaveRenameDeleteList()
        Dim city As New CityEditItem With {.Name = "Elm Falls"}
        _service.SaveCity(city, False, 1, "ws1")
        ' The save result is a list of messages, and a name that differs only in case from an
        ' existing city gives exactly one, so city names are compared case-insensitively.
        Assert.Single(_service.SaveCity(New CityEditItem With {.Name = "elm falls"}, False, 1, "ws1"))
        city.Name = "Elm City"
        ' The first save filled in CityId, so this second save renames the same row; the event log
        ' checked below expects "Elm Falls -> Elm City" for it.
        _service.SaveCity(city, False, 1, "ws1")
        Dim subdivision As New SubdivisionEditItem With {.Name = "Oak Acres", .CityId = city.CityId}
        _service.SaveSubdivision(subdivision, False)
        ' Name lookups ignore case, as "ELM CITY" and "oak acres" both resolve to the saved ids.
        Assert.Equal({city.CityId, subdivision.SubdivisionId, 1}, {_service.GetCityId("ELM CITY"), _service.GetSubdivisionId("oak acres"), _service.GetSubdivisionCount()})
        Assert.Equal("Elm City", _service.GetSubdivisionListingInitializationInfo().Subdivisions.Single().CityName)
        ' An id that no city has gives an empty grid rather than an error.
        Assert.Empty(_service.GetSubdivisionGridItems(city.CityId + 1))
        Assert.Equal("Oak Acres", _service.GetCityEntities(True).Single().Subdivisions.Single().Name)
        Assert.Equal("Elm City", _service.GetCityListingInitializatinInfo().Cities.Single().Name)
        _service.LogSubdivisionNameChange(New SubdivisionNameChangeArgs With {.OldName = "Oak", .NewName = "Oak Acres", .Workstation = "ws1"})
        Using context = _db.CreateContext()
            ' Entries are filtered by workstation and ordered by id, so the city rename logged by
            ' SaveCity is expected before the subdivision change logged directly.
            Assert.Equal({"Elm Falls -> Elm City", "Oak -> Oak Acres"}, context.EventLogs.Where(Function(e) e.Workstation = "ws1").OrderBy(Function(e) e.EventLogId).Select(Function(e) e.Details))
        End Using
        _AddLegals(New Legal With {.DocumentId = 1, .SubdivisionId = subdivision.SubdivisionId})
        ' While the legal still points at the subdivision, each delete returns one message, and
        ' the city also refuses because its subdivision remains.
        Assert.Equal({1, 1}, {_service.DeleteSubdivision(subdivision.SubdivisionId).Count, _service.DeleteCity(city).Count})
        _service.TruncateSubdivisionsTable()
        Assert.Equal(0, _service.GetSubdivisionCount())
        ' Once the subdivisions are gone, the same city delete returns no messages.
        Assert.Empty(_service.DeleteCity(city))
    End Sub

    <Fact>
    Public Sub TRS_SaveListDeleteAndLookupFromData()
        ' "2n" is saved in lower case; every list below shows "2N", so township values come back
        ' upper-cased.
        For Each trs In {("10N", "3W", "1"), ("2n", "3W", "12"), ("2N", "4W", "2")}
            _service.SaveTRS(New TownshipRangeSectionEntity With {.Township = trs.Item1, .Range = trs.Item2, .Section = trs.Item3})
        Next
        Dim info = _service.GetTRSInitializationInfo(New TRSCriteria With {.RangeFilter = "3W"})
        ' Townships sort by number, not text: "2N" comes before "10N", where ordinal text order
        ' would put "10N" first.
        Assert.Equal({"2N", "10N"}, info.GridItems.Select(Function(t) t.Township))
        ' Passing True puts a blank entry at the head of the dropdown.
        Assert.Equal({"", "2N", "10N"}, _service.GetTownshipsForDropdown(True, "3W").Select(Function(t) t.Display))
        ' The "2n" filter matches "2N" whatever the case, and section-first order lists section
        ' "2" before "12" by number.
        Assert.Equal({"2", "12"}, _service.GetTRSGridItems(New TRSCriteria With {.TownshipFilter = "2n", .UseSectionTownshipRangeOrder = True}).Select(Function(t) t.Section))
        ' The second legal's township " 5s" has a leading space and lower case, and no lookup row
        ' exists for it yet.
        _AddLegals(New Legal With {.DocumentId = 2, .Township = "2N", .Range = "4W", .Section = "2"}, New Legal With {.DocumentId = 2, .Township = " 5s", .Range = "1E", .Section = "7"})
        ' Deleting by values with id 0 is refused with one message because the legal above uses 2N
        ' 4W 2.
        Assert.Single(_service.DeleteTRS(0, "2N", "4W", "2", False))
        ' The first 3W grid item is township 2N, section 12, which no legal uses, so it deletes
        ' with no messages.
        Assert.Empty(_service.DeleteTRS(info.GridItems(0).TownshipRangeSectionId, "2N", "3W", "12", False))
        _service.CreateTRSLookupFromData()
        ' Building the lookup from legal data trims and upper-cases " 5s" into "5S".
        Assert.Contains(_service.GetTRSGridItems(New TRSCriteria), Function(t) t.Township = "5S" AndAlso t.Section = "7")
        ' The new 5S row is refused like 2N 4W 2, since its legal still uses it.
        Assert.Single(_service.DeleteTRS(0, "5S", "1E", "7", False))
    End Sub

    <Fact>
    Public Sub TRSFormatting_SortKeysAndFraction()
        ' The sort key pads the whole number to four digits, turns the fraction into three
        ' decimals and upper-cases the direction: "10 1/2n" gives "0010.500N".
        Assert.Equal({"0002.000N", "0010.500N"}, {_service.ReturnTRSGridTownshipOrRangeSort("2N"), _service.ReturnTRSGridTownshipOrRangeSort("10 1/2n")})
        ' Sections pad to two digits with three decimals, so "5" gives "05.000".
        Assert.Equal("05.000", _service.ReturnTRSGridSectionSort("5"))
        ' Only the fraction part is returned, and it is empty when there is none: "2 1/2N" gives
        ' "1/2", "10N" gives "".
        Assert.Equal({"1/2", "", "3/4", "1/2"}, {"2 1/2N", "10N", "3/4", "1/2N"}.Select(AddressOf _service.ReturnTRSGridFraction))
        ' A bare fraction section must sort before section 1 in ordinal order.
        Assert.True(String.CompareOrdinal(_service.ReturnTRSGridSectionSort("1/2"), _service.ReturnTRSGridSectionSort("1")) < 0)
    End Sub

    <Fact>
    Public Sub DocumentLegals_ReadSortSurveysNotes()
        _AddLegals(New Legal With {.DocumentId = 30, .SortOrder = 5, .Lot = "2", .SurveyName = "Hill Survey"},
                   New Legal With {.DocumentId = 30, .SortOrder = 2, .Lot = "1", .SurveyName = "Hill Survey "},
                   New Legal With {.DocumentId = 31, .SurveyName = "Abbot Survey"})
        ' Legals come back in SortOrder order, 2 before 5, so lot "1" precedes lot "2".
        Assert.Equal({"1", "2"}, _service.GetDocumentLegals(30).Select(Function(l) l.Lot))
        ' The count returned covers the legals of both documents, two for 30 plus one for 31.
        Assert.Equal(3, _service.CorrectLegalSorts(30, 31))
        ' "Hill Survey" and "Hill Survey " collapse into one name, so names are trimmed before
        ' duplicates are removed, and the list is alphabetical.
        Assert.Equal({"Abbot Survey", "Hill Survey"}, _service.GetSurveyNamesForDropDown())
        ' Notes longer than 500 characters are cut to exactly 500.
        Assert.Equal(500, _service.TruncateNotes(New String("x"c, 600)).Length)
    End Sub
End Class
