Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class MarriageLicenseProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    ''' <summary>
    ''' Leaves the connection string unset, so ProcessorBase reads it from the application's
    ''' configuration the first time a context is created.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Lookups "
    Public Function GetGenderEntities() As List(Of MarriageGenderEntity)
        Using context = CreateContext()
            ' AsNoTracking returns detached genders, ordered by id.
            Return context.MarriageGenders.AsNoTracking().OrderBy(Function(g) g.MarriageGenderId).ToList()
        End Using
    End Function

    Public Function GetRaces(onlyRacesWithExportValue As Boolean, includeInactive As Boolean) As List(Of MarriageRaceEntity)
        Using context = CreateContext()
            ' includeInactive True drops the Active test, and onlyRacesWithExportValue True keeps
            ' only races that have an ExportValue. With both False the result is every active
            ' race, with or without an export value, ordered by description.
            Return context.MarriageRaces.AsNoTracking().Where(Function(r) (includeInactive OrElse r.Active) AndAlso (Not onlyRacesWithExportValue OrElse r.ExportValue IsNot Nothing)).
                OrderBy(Function(r) r.Description).ToList()
        End Using
    End Function

    Public Function GetRaceExportValue(raceID As Integer) As Integer?
        Using context = CreateContext()
            ' Nothing comes back both when no race has the id and when the race has no
            ' ExportValue, so a caller cannot tell the two apart.
            Return context.MarriageRaces.Where(Function(r) r.MarriageRaceId = raceID).Select(Function(r) r.ExportValue).FirstOrDefault()
        End Using
    End Function

    ' The lookups below go by description (any case) when one is given, else by id.
    Public Function GetMarriageRaceEntity(criteria As MarriageRaceCriteria) As MarriageRaceEntity
        ' Nothing or whitespace becomes an empty string, and that switches the lookup below to the
        ' id.
        Dim description As String = _Lower(criteria.RaceDescription)
        Using context = CreateContext()
            ' Both sides are lower-cased, so " Other " matches a stored "OTHER". When neither a
            ' description nor an id is given, GetValueOrDefault makes the id 0.
            Return context.MarriageRaces.FirstOrDefault(Function(r) If(description = "", r.MarriageRaceId = criteria.MarriageRaceId.GetValueOrDefault(), r.Description.ToLower() = description))
        End Using
    End Function

    Public Function GetMarriageEndReasonEntity(criteria As MarriageEndReasonCriteria) As MarriageEndReasonEntity
        Dim description As String = _Lower(criteria.EndReasonDescription)
        Using context = CreateContext()
            ' This follows the race lookup: a blank description falls back to EndReasonId, and a
            ' missing id becomes 0.
            Return context.MarriageEndReasons.FirstOrDefault(Function(r) If(description = "", r.MarriageEndReasonId = criteria.EndReasonId.GetValueOrDefault(), r.Description.ToLower() = description))
        End Using
    End Function

    Public Function GetMarriageStateEntity(criteria As StateCriteria) As MarriageStateEntity
        Dim description As String = _Lower(criteria.StateAbbreviation)
        Using context = CreateContext()
            ' The one text is tried against both the abbreviation and the full name, so either
            ' form finds the state.
            Return context.MarriageStates.FirstOrDefault(Function(s) If(description = "", s.MarriageStateId = criteria.StateId.GetValueOrDefault(),
                s.Abbreviation.ToLower() = description OrElse s.Description.ToLower() = description))
        End Using
    End Function

    ' None when the abbreviation or name is no marriage state's.
    Public Function GetMarriageStateFromString(stateString As String) As MarriageStates
        ' A blank string goes by StateId, which this criteria leaves unset, so it looks for id 0.
        ' A state that is not found gives Nothing, which If turns into 0 before the cast.
        Return CType(If(GetMarriageStateEntity(New StateCriteria With {.StateAbbreviation = stateString})?.MarriageStateId, 0), MarriageStates)
    End Function
#End Region
#Region " Fields "
    ' Data entry sees the visible fields; the validation settings see them all.
    Public Function GetMarriageFieldsForState(marriageState As MarriageStates, context As FieldValidationContexts) As List(Of MarriageStateFieldEntity)
        ' Any context other than ValidationSettings counts as data entry and gets only the visible
        ' fields.
        Dim all As Boolean = context = FieldValidationContexts.ValidationSettings
        Using db = CreateContext()
            Return db.MarriageStateFields.AsNoTracking().Where(Function(f) f.MarriageState = marriageState AndAlso (all OrElse f.IsVisible)).
                OrderBy(Function(f) f.MarriageStateFieldId).ToList()
        End Using
    End Function

    Public Function GetMarriageFieldTypes() As List(Of StandardComboBoxItem)
        ' There is one item per member of MarriageFieldTypes. Its value is the member and its text
        ' is the member's name, in the order Enum.GetValues gives.
        Return [Enum].GetValues(Of MarriageFieldTypes)().Select(Function(t) New StandardComboBoxItem(t, t.ToString())).ToList()
    End Function

    Public Sub UpdateMarriageLicenseSettings(marriageStateFieldEntities As List(Of MarriageStateFieldEntity))
        Using context = CreateContext()
            ' UpdateRange marks keyed entities Modified, so every column is written from what the
            ' caller passes. All rows go out in one SaveChanges.
            context.MarriageStateFields.UpdateRange(marriageStateFieldEntities)
            context.SaveChanges()
        End Using
    End Sub
#End Region
#Region " Licence Numbers "
    Public Function IsLicenseNumberUsed(licenseNumberToCheck As String, licenseIdToIgnore As Integer) As Boolean
        Using context = CreateContext()
            ' Leaving out licenseIdToIgnore lets a license being edited keep its own number.
            ' Passing an id that no license has checks against every license. The match on the
            ' number is exact.
            Return context.MarriageLicenses.Any(Function(l) l.LicenseNumber = licenseNumberToCheck AndAlso l.MarriageLicenseId <> licenseIdToIgnore)
        End Using
    End Function

    Public Function IsMasterControlNumberUsed(masterControlNumber As String) As Boolean
        Using context = CreateContext()
            ' No license is left out, so a saved license's own master control number counts as
            ' used.
            Return context.MarriageLicenses.Any(Function(l) l.MasterControlNumber = masterControlNumber)
        End Using
    End Function
#End Region
#Region " Private Methods "
    Private Shared Function _Lower(text As String) As String
        Return If(text, String.Empty).Trim().ToLower()
    End Function
#End Region
End Class
