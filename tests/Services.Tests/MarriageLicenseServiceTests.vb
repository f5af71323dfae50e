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
    Public Sub Lookups_GendersRacesEndReasonsAndStates()
        Assert.Equal({"Male", "Female", "Other"}, _service.GetGenderEntities().Select(Function(g) g.Description))
        Assert.Equal(6, _service.GetRaces(False, False).Count)
        Assert.Equal(5, _service.GetRaces(True, False).Count)
        Dim oriental = _service.GetMarriageRaceEntity(New MarriageRaceCriteria With {.RaceDescription = "oriental"})
        Assert.False(oriental.Active)
        Assert.Equal(4, _service.GetRaceExportValue(oriental.MarriageRaceId))
        Assert.Equal("White", _service.GetMarriageRaceEntity(New MarriageRaceCriteria With {.MarriageRaceId = 1}).Description)
        Assert.Equal("Divorce", _service.GetMarriageEndReasonEntity(New MarriageEndReasonCriteria With {.EndReasonId = 2}).Description)
        Assert.Equal(3, _service.GetMarriageEndReasonEntity(New MarriageEndReasonCriteria With {.EndReasonDescription = "Annulment"}).MarriageEndReasonId)
        Assert.Equal("Indiana", _service.GetMarriageStateEntity(New StateCriteria With {.StateAbbreviation = "in"}).Description)
        Assert.Equal("OH", _service.GetMarriageStateEntity(New StateCriteria With {.StateId = 3}).Abbreviation)
        Assert.Equal(MarriageStates.Michigan, _service.GetMarriageStateFromString("Michigan"))
        Assert.Equal(MarriageStates.None, _service.GetMarriageStateFromString("TX"))
        Assert.Throws(Of ArgumentException)(Sub() _service.GetMarriageRaceEntity(New MarriageRaceCriteria()))
    End Sub

    <Fact>
    Public Sub Fields_PerContext_AndSettingsSaved()
        Assert.Equal(4, _service.GetMarriageFieldsForState(MarriageStates.Ohio, FieldValidationContexts.DataEntry).Count)
        Dim info = _service.GetMarriageFieldValidationSettingsInitializationInfo(MarriageStates.Ohio)
        Assert.Equal(5, info.MarriageFields.Count)
        Assert.Contains(info.MarriageFieldTypes, Function(t) t.Display = "DateValue")
        Dim hidden = info.MarriageFields.Single(Function(f) Not f.IsVisible)
        hidden.IsVisible = True
        hidden.IsRequired = True
        _service.UpdateMarriageLicenseSettings(New List(Of DocuProCommon.Entities.MarriageStateFieldEntity) From {hidden})
        Assert.True(_service.GetMarriageFieldsForState(MarriageStates.Ohio, FieldValidationContexts.DataEntry).Single(Function(f) f.FieldName = hidden.FieldName).IsRequired)
        Assert.Equal(4, _service.GetMarriageFieldsForState(MarriageStates.Michigan, FieldValidationContexts.DataEntry).Count)
    End Sub

    <Fact>
    Public Sub LicenceNumbers_UsedChecks()
        Dim id As Integer
        Using context = _db.CreateContext()
            Dim licence As New MarriageLicense With {.LicenseNumber = "2024-0001", .MasterControlNumber = "MC77"}
            context.MarriageLicenses.Add(licence)
            context.SaveChanges()
            id = licence.MarriageLicenseId
        End Using
        Assert.True(_service.IsLicenseNumberUsed("2024-0001", 0))
        Assert.False(_service.IsLicenseNumberUsed("2024-0001", id))
        Assert.True(_service.IsMasterControlNumberUsed("MC77"))
        Assert.False(_service.IsMasterControlNumberUsed("MC78"))
        Assert.Throws(Of ArgumentException)(Sub() _service.IsLicenseNumberUsed(" ", 0))
    End Sub
End Class
