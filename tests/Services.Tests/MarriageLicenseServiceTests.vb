Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports Processors.Data
Imports Xunit

Public Class MarriageLicenseServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As MarriageLicenseService

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New MarriageLicenseService(db.ConnectionString)
    End Sub

    <Fact>
    Public Sub Lookups_ByIdOrDescription()
        ' The gender lookup is expected in this fixed order, not sorted by description.
        Assert.Equal({"Male", "Female", "Other"}, _service.GetGenderEntities().Select(Function(g) g.Description))
        ' Setting the first flag to True drops one of the six races.
        Assert.Equal({6, 5}, {_service.GetRaces(False, False).Count, _service.GetRaces(True, False).Count})
        ' The race is found by description whatever the case.
        Dim oriental = _service.GetMarriageRaceEntity(New MarriageRaceCriteria With {.RaceDescription = "oriental"})
        ' The export value is a separate code for the race, not its id.
        Assert.Equal(4, _service.GetRaceExportValue(oriental.MarriageRaceId))
        Assert.Equal("Divorce", _service.GetMarriageEndReasonEntity(New MarriageEndReasonCriteria With {.EndReasonId = 2}).Description)
        ' State abbreviations match whatever the case: "in" finds Indiana.
        Assert.Equal("Indiana", _service.GetMarriageStateEntity(New StateCriteria With {.StateAbbreviation = "in"}).Description)
        Assert.Equal(MarriageStates.Michigan, _service.GetMarriageStateFromString("Michigan"))
        ' Only full state names convert; an abbreviation such as "TX" gives None rather than an
        ' error.
        Assert.Equal(MarriageStates.None, _service.GetMarriageStateFromString("TX"))
    End Sub

    <Fact>
    Public Sub Fields_PerContext_AndSettingsSaved()
        Dim info = _service.GetMarriageFieldValidationSettingsInitializationInfo(MarriageStates.Ohio)
        Assert.Contains(info.MarriageFieldTypes, Function(t) t.Display = "DateValue")
        ' The Ohio settings must hold exactly one hidden field, or Single throws.
        Dim hidden = info.MarriageFields.Single(Function(f) Not f.IsVisible)
        hidden.IsVisible = True
        ' Only the changed field is passed, so the update works on a partial list.
        _service.UpdateMarriageLicenseSettings({hidden}.ToList())
        ' With the hidden field now visible, Ohio data entry shows five fields.
        Assert.Equal(5, _service.GetMarriageFieldsForState(MarriageStates.Ohio, FieldValidationContexts.DataEntry).Count)
    End Sub

    <Fact>
    Public Sub LicenceNumbers_UsedChecks()
        Dim licence As New MarriageLicense With {.LicenseNumber = "2024-0001", .MasterControlNumber = "MC77"}
        Using context = _db.CreateContext()
            context.MarriageLicenses.Add(licence)
            context.SaveChanges()
        End Using
        ' An exclude id of 0 matches no licence, so any licence already holding the number counts.
        Assert.True(_service.IsLicenseNumberUsed("2024-0001", 0))
        ' Passing the licence's own id leaves it out, so a licence being edited does not clash
        ' with its own number.
        Assert.False(_service.IsLicenseNumberUsed("2024-0001", licence.MarriageLicenseId))
        Assert.True(_service.IsMasterControlNumberUsed("MC77"))
    End Sub
End Class
